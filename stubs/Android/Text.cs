// Stands in for Android.Text: text watchers, editable and spanned text, and Html.FromHtml, which
// keeps the text of the markup.
using System.Net;
using System.Text.RegularExpressions;
using Java.Lang;

namespace Android.Text
{
    public interface IEditable : ICharSequence { }
    public interface ISpanned : ICharSequence { }

    public interface ITextWatcher
    {
        void AfterTextChanged(IEditable s);
        void BeforeTextChanged(ICharSequence s, int start, int count, int after);
        void OnTextChanged(ICharSequence s, int start, int before, int count);
    }

    internal sealed class Editable : Object, IEditable, ISpanned
    {
        readonly string text;
        internal Editable(string text) { this.text = text; }
        public override string ToString() => text;
    }

    public static class Html
    {
        /// <summary>
        /// Tags are removed without a trace, so &lt;br&gt; and &lt;p&gt; give no line breaks and no
        /// styling is kept, unlike Android's Html.fromHtml.
        /// </summary>
        public static ISpanned FromHtml(string source) => new Editable(WebUtility.HtmlDecode(Regex.Replace(source, "<[^>]*>", "")));
    }
}

namespace Android.Text.Method
{
    public class LinkMovementMethod : Java.Lang.Object { }
}

namespace Android.Text.Format
{
    public static class DateUtils { }
}
