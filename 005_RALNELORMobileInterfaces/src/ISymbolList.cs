/*
 * Describes a paged, sortable list of symbol snapshots: IPagedData supplies the current page and
 * page count, and ISymbolList adds identity, type, sort state, filter text and the rows. Sort
 * column and direction have no setters, so they change only through SortBy.
 */
using System.Collections.Generic ;

namespace RALNELOR.Mobile.Interfaces
{
    public interface IPagedData
    {
        int TotalPages { get; set; }
        int Page { get; set; }
    }

    public interface ISymbolList : IPagedData
    {
        int Count { get; }
        int VirtualCount { get; }
        IList<ISymbolSnapshot> SymbolData { get; }
        string ID { get; }
        ListTypeEnum ListType { get; }
        int SortColumn { get; }
        SortEnum SortDir { get; }
        string AsOfDate { get; set; }
        string Filtered { get; }
        string Name { get; set; }
        void ClearData();
        void SortBy(int sortColumn, SortEnum sortDir);

        public enum ListTypeEnum
        {
            /// <summary>
            /// List is 0, so it is the default value of an unset ListTypeEnum.
            /// </summary>
            List = 0,
            WatchList = 1,
            Scan = 2,
            Index = 3,
            Portfolio = 4
        }

        public enum SortEnum
        {
            /// <summary>
            /// Directions start at 1, so an unset SortEnum holds 0, which matches neither member.
            /// </summary>
            Asc = 1, Desc = 2
        }
    }
}
