// Stands in for FatturaElettronica.Defaults.Instance of the FatturaElettronica library: the profile
// an invoice is created for (FormatoTrasmissione FPR12 for private parties, FPA12 for public administration).
namespace FatturaElettronica.Defaults
{
    public enum Instance { Privati, PubblicaAmministrazione }
}
