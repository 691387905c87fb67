/*
 * Adds market fields to a symbol: price and changes held as double, entry, shares and account as
 * decimal, and volume as a string.
 */
namespace RALNELOR.Mobile.Interfaces
{
    public interface ISymbolSnapshot : ISymbol
    {
        string Volume { get; set; }
        double NetChange { get; set; }
        double PercentChange { get; set; }
        double Price { get; set; }
        decimal Entry { get; set; }
        decimal Shares { get; set; }
        decimal AccountID { get; set; }
    }
}
