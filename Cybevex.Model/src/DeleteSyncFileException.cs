using System;

namespace Cybevex.Model
{
    /// <summary>
    /// DeleteSyncFileException
    /// </summary>
    public class DeleteSyncFileException : Exception
    {
        /// <summary>
        /// Creates a new DeleteSyncFileException
        /// </summary>
        public DeleteSyncFileException()
        {
        }
    }
}
