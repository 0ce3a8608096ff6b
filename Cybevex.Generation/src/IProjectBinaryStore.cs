using System;
using System.Threading.Tasks;

namespace Cybevex.Generation
{
    /// <summary>
    /// Hands out a template of a project version as its loaded document object (a Word document,
    /// workbook, presentation, PDF, schema or text document), ready to be filled.
    /// </summary>
    public interface IProjectBinaryStore
    {
        Task<object> GetDocumentObjectAsync(Guid projectGuid, Guid documentGuid, string version);
    }
}
