namespace Cybevex.Model
{
    /// <summary>
    /// None is last, so it is not the zero default; an unset value reads as Low.
    /// </summary>
    public enum LocationAccuracy
    {
        Low,
        High,
        None
    }
}
