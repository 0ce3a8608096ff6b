/*
 * Seven home page choices valued 0 to 6, with Home as the default.
 */
namespace Cybevex.Model
{
    public enum CurrentXFormsHomePage
    {
        Home = 0,
        Tasks = 1,
        GroupTasks = 2,
        Forms = 3,
        AnswerFiles = 4,
        Documents = 5,
        System = 6
    }
}
