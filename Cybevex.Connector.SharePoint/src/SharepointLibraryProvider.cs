/*
 * Library provider that fetches a linked document's bytes by HTTP GET from the URL held in
 * referenceId, using credentials read from its configuration in Initialize. Only the reference
 * overload of GetBinary does any work; the other read and write members return null or empty or do
 * nothing, and IsLink reports items as links.
 */
using System;
using System.IO;
using System.Net;

public class SharepointLibraryProvider : Cybevex.Library.LibraryProvider
{
    /// <summary>
    /// Set by Initialize from the username, password and domain keys; an empty username means
    /// default credentials are used.
    /// </summary>
    private string m_UserName;
    private string m_Password;
    private string m_Domain;

    public override byte[] GetBinary(string connectionString, string uniqueId, string referenceId, DateTime publishedBy)
    {
        // Is a link: https://my.sharepoint.com/Shared%20Documents/office%20doc.docx"

        if (referenceId.StartsWith("file", StringComparison.OrdinalIgnoreCase))
        {
            // File references are not fetched and yield null.
            return null;
        }

        WebRequest request;
        WebResponse response;
        Stream reader;
        using (var _FileStream = new MemoryStream())
        {
            // The response is copied through this buffer into the memory stream until Read returns
            // 0.
            var buffer = new byte[1025];
            int bytesRead;
            try
            {
                request = WebRequest.Create(referenceId);
                request.Method = "GET";
                if (string.IsNullOrEmpty(m_UserName))
                {
                    // With no configured username, the process's default credentials are sent.
                    request.Credentials = CredentialCache.DefaultCredentials;
                }
                else
                {
                    var cache = new CredentialCache();
                    // Only the URI registered in the credential cache is normalized, as in
                    // SharePointAction: spaces, backslashes, doubled slashes, then :// restored.
                    // The request itself still goes to referenceId unchanged.
                    var fileRef = referenceId.Replace(" ", "%20");
                    fileRef = fileRef.Replace("\\", "/");
                    fileRef = fileRef.Replace("//", "/");
                    fileRef = fileRef.Replace(":/", "://");
                    // The same account goes under NTLM, Kerberos and Negotiate with the domain,
                    // and under Basic without it.
                    cache.Add(new System.Uri(fileRef), "NTLM", new NetworkCredential(m_UserName, m_Password, m_Domain));
                    cache.Add(new System.Uri(fileRef), "Kerberos", new NetworkCredential(m_UserName, m_Password, m_Domain));
                    cache.Add(new System.Uri(fileRef), "Negotiate", new NetworkCredential(m_UserName, m_Password, m_Domain));
                    cache.Add(new System.Uri(fileRef), "Basic", new NetworkCredential(m_UserName, m_Password));
                    request.Credentials = cache;
                }

                response = request.GetResponse();
                reader = response.GetResponseStream();
                do
                {
                    bytesRead = reader.Read(buffer, 0, buffer.Length);
                    _FileStream.Write(buffer, 0, bytesRead);
                }
                while (bytesRead > 0);
                reader.Close();
                response.Close();
                return _FileStream.ToArray();
            }
            catch
            {
                // Any failure, from a bad URL to a network or authentication error, returns null
                // instead of throwing.
                return null;
            }
        }
    }
    
    /// <summary>
    /// Lookup by data id is not supported and always returns null.
    /// </summary>
    public override byte[] GetBinary(string connectionString, Guid dataGuid)
    {
        return null;
    }

    public override string GetText(string connectionString, string uniqueId, DateTime publishedBy)
    {
        //not supported
        return "";
    }

    public override bool IsLink
    {
        get { return true; }
    }

    public override void UpdateBinary(string connectionString, string uniqueId, byte[] itemData, string extension)
    {
        //not supported
    }

    public override void UpdateText(string connectionString, string uniqueId, string itemData)
    {
        //not supported
    }

    public override void Initialize(string name, System.Collections.Specialized.NameValueCollection config)
    {
        // A null config is rejected before base initialization; missing keys leave the credential
        // fields null.
        if (config == null)
            throw new ArgumentNullException("config");

        base.Initialize(name, config);

        m_UserName = config["username"];
        m_Password = config["password"];
        m_Domain = config["domain"];
    }
}
