/*
 * Pairs a value with a flag saying whether it is convertible.
 */
namespace Cybevex.CalcEngine.Design
{
    public struct StackValue
    {
        public bool IsConvertible;
        public object Value;
    }
}
