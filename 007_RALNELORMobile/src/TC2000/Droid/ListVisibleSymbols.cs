/*
 * Holds a start index and an end index; the class has no behavior.
 */
namespace RALNELOR.Mobile.TC2000.Droid
{
    class ListVisibleSymbols
    {
        public int StartIndex;
        public int EndIndex;

        public ListVisibleSymbols()
        {
        }
    }
}
