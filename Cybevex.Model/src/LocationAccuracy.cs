namespace Cybevex.Model
{
    /// <summary>
    /// None is not first, so it is not the zero default; an unset value reads as Low.
    /// </summary>
    public enum LocationAccuracy
    {
        Low,
        High,
        None,
        Unknown,
        Simulated
    }
}
