/*
 * Assignment target kinds, with User as 0, and so the default, and Group as 1.
 */
namespace Cybevex.Model
{
    public enum TaskListStateAssignedType
    {
        User = 0,
        Group = 1
    }
}
