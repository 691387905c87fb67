/*
 * Loads symbol lists asynchronously: Load builds a list from an ID, name and type, optionally with
 * a filter, while LoadMore, ReLoad and RefreshSymbols take an existing list and return a list.
 */
using System.Threading.Tasks ;

namespace RALNELOR.Mobile.Interfaces
{
    public interface IListRepository
    {
        Task<ISymbolList> LoadMore(ISymbolList list);
        Task<ISymbolList> Load(string listID, string name, ISymbolList.ListTypeEnum type);
        Task<ISymbolList> Load(string listID, string name, ISymbolList.ListTypeEnum type, string filter) ;
        Task<ISymbolList> ReLoad(ISymbolList list, string filter);
        Task<ISymbolList> RefreshSymbols(ISymbolList list, int startIndex, int endIndex, string filter);
    }
}
