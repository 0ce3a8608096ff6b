/*
 * Two certificate sources: Thumbprint, which is 0 and the default, and Upload, which is 1.
 */
using System;

namespace Cybevex.Model
{
    [Serializable]
    public enum CertificateType
    {
        Thumbprint = 0,
        Upload = 1
    }
}
