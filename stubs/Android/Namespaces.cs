// Stands in for namespaces the app's files only import (one type each, so the imports compile).
namespace Android.OS.Mtp { public static class MtpConstants { } }
namespace Android.Gestures { public class Gesture : Java.Lang.Object { } }
namespace Android.Media { public class MediaPlayer : Java.Lang.Object { } }
namespace Android.Runtime { public sealed class PreserveAttribute : System.Attribute { } }
