/*
 * Minimal identity for a symbol: a numeric ID, the symbol text and a description.
 */
namespace RALNELOR.Mobile.Interfaces
{
    public interface ISymbol
    {
        int ID { get; set; }
        string Sym { get; set; }
        string Description { get; set; }
    }
}
