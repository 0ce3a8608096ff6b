/*
 * Sends the documents of a workflow action to a REST endpoint and returns the HTTP status and
 * response text as action outputs. GetAvailableInputs declares the design-time inputs. RunAsync
 * reads and checks them, then builds one HttpRequestMessage. Without multipart, the single .xml or
 * .json document becomes a UTF-8 string body. With multipart, GetDocumentBinaries turns every
 * document into a form part. Any exception thrown along the way is caught, added as a message, and
 * turns the result into Fail.
 */
using System;
using System.Linq;
using System.Collections.Generic;
using System.Linq.Expressions;
using System.Net;
using System.Net.Http;
using System.Text;
using System.Threading.Tasks;
using Cybevex.Common;
using Cybevex.Model;
using Cybevex.Extension.Action;
using Cybevex.QAWizard;
using Cybevex.QAWizard.Design;
using Cybevex.DataObjects;
using ValueTypes = Cybevex.Extension.Action.ValueTypes;
using AvailableOutput = Cybevex.Extension.Action.AvailableOutput;
using AvailableInput = Cybevex.Extension.Action.AvailableInput;


namespace Cybevex.Extension.ActionBuiltin
{
  internal class RESTAction : ActionConnector
  {
    #region Variables

    private const string ACTIONNAME = "Send to REST Service";
    /// <summary>
    /// Each input and output Id is used both when it is declared and when RunAsync reads or fills
    /// it, so the two uses must keep the same value.
    /// </summary>
    private readonly Guid m_AttributeHttpMethod = new Guid("67D6500A-91EF-4327-A1C1-632A046824E8");
    private readonly Guid m_AttributeUrl = new Guid("334C4333-A30A-4FD3-AB4C-8B4D990C8B45");
    private readonly Guid m_AttributeBasicAuthUsername = new Guid("5E1131CB-DFBB-455D-9DB6-C3F002A9FB33");
    private readonly Guid m_AttributeBasicAuthPassword = new Guid("A7573051-7020-4DA8-ACB7-9085A137841E");
    private readonly Guid m_AttributeCustomHeader = new Guid("024B72CE-C203-44B6-84A3-E181EED5FCFE");
    private readonly Guid m_AttributeAccessToken = new Guid("4437BAEC-69CA-454C-8B32-E67593C1AB78");
    private readonly Guid m_AttributeSendMultipart = new Guid("A705B049-7B3A-4D8A-B101-14EE7336F610");
    private readonly Guid m_OutputHttpStatus = new Guid("E8FAA52A-8A6C-4377-B410-E0C1E8FDFAD1");
    private readonly Guid m_OutputResponse = new Guid("C2353F46-2552-4A49-8223-6C39DAFA4D8A");
    private const string HTTPSTATUS = "HTTP Status";
    private const string RESPONSE = "Response";

    public override ExtensionIdentity ExtensionIdentity { get; protected set;  } = new ExtensionIdentity { Id = new Guid("AA5FE814-5274-4142-8B84-BAFEB479357F"), Name = ACTIONNAME };

    #endregion

    /// <summary>
    /// Only the URL input is marked Required. Custom Headers is a key/value input, read in RunAsync
    /// through GetInputKeyValues rather than GetInputValue.
    /// </summary>
    public override List<AvailableInput> GetAvailableInputs()
    {
      return new List<AvailableInput>
      {
          new AvailableInput { Id = m_AttributeHttpMethod, Name = "HTTP Method" },
          new AvailableInput { Id = m_AttributeUrl, Name = "URL", Required = true },                                  // Publish URL
          new AvailableInput { Id = m_AttributeBasicAuthUsername, Name = "Basic Auth Username" },                    // Basic Auth Username
          new AvailableInput { Id = m_AttributeBasicAuthPassword, Name = "Basic Auth Password" },                    // Basic Auth Password
          new AvailableInput { Id = m_AttributeCustomHeader, Name = "Custom Headers", InstanceLimit = 0, IsKeyValue = true }, // Custom Header
          new AvailableInput { Id = m_AttributeAccessToken, Name = "Send Access Token", ValueType = ValueTypes.Boolean }, //Send Access Token
          new AvailableInput { Id = m_AttributeSendMultipart, Name = "Send as Multipart", ValueType = ValueTypes.Boolean }
      };
    }

    /// <summary>
    /// These Ids and names match the ActionOutput objects that RunAsync fills after the response
    /// arrives.
    /// </summary>
    public override List<AvailableOutput> GetAvailableOutputs()
    {
      return new List<AvailableOutput>
      {
          new AvailableOutput { Id = m_OutputHttpStatus, Name = HTTPSTATUS },
          new AvailableOutput { Id = m_OutputResponse, Name = RESPONSE }, // Response from Server
      };
    }

    public override async Task<ActionResult> RunAsync(ActionProperties properties)
    {
      var actionResult = new ActionResult();

      try
      {
        var url = properties.GetInputValue(m_AttributeUrl, string.Empty);
        // When no method is configured, the request is sent as POST.
        var httpMethod = properties.GetInputValue(m_AttributeHttpMethod, "POST");
        var contentType = string.Empty;
        var body = string.Empty;
        var basicAuthUsername = properties.GetInputValue(m_AttributeBasicAuthUsername, string.Empty);
        var basicAuthPassword = properties.GetInputValue(m_AttributeBasicAuthPassword, string.Empty);
        var sendAccessToken = properties.GetInputValue(m_AttributeAccessToken, false);
        var customHeaders = properties.GetInputKeyValues<string>(m_AttributeCustomHeader);
        var useMultiPart = properties.GetInputValue(m_AttributeSendMultipart, false);

        // Only GET, POST, PUT and PATCH are accepted, in any letter case. For example, "delete"
        // throws here, and the catch below turns that into a Fail result.
        if (!string.Equals(httpMethod, "GET", StringComparison.OrdinalIgnoreCase) &&
            !string.Equals(httpMethod, "POST", StringComparison.OrdinalIgnoreCase) &&
            !string.Equals(httpMethod, "PUT", StringComparison.OrdinalIgnoreCase) &&
            !string.Equals(httpMethod, "PATCH", StringComparison.OrdinalIgnoreCase))
        {
          throw new ApplicationException("Invalid HTTP Method \"" + httpMethod + "\"");
        }
        if (string.IsNullOrEmpty(url))
        {
          throw new ApplicationException("No URL. Check action properties in Design.");
        }

        MultipartFormDataContent multipartFormContent = null;
        var bodyFound = false;

        // In non-multipart mode only .xml and .json documents become the body, and other documents
        // are not sent at all. The extension match is exact and case-sensitive, so ".JSON" is
        // skipped.
        if (!useMultiPart)
        {
          foreach (var document in properties.Documents)
          {
            // This check runs before the switch, so a second XML or JSON document throws before
            // its text is read. For example, a.xml followed by b.json fails.
            if (bodyFound)
            {
              if (document.Extension == ".json" || document.Extension == ".xml")
              {
                throw new ApplicationException("Multiple XML or JSON body documents found.");
              }
            }

            switch (document.Extension)
            {
              case ".xml":
                bodyFound = true;
                contentType = "application/xml";
                body = await GetDocumentTextAsync(properties, document);
                break;

              case ".json":
                bodyFound = true;
                contentType = "application/json";
                body = await GetDocumentTextAsync(properties, document);
                break;
            }
          }
        }
        else
        {
          // The multipart content replaces any string body, and its boundary comes from
          // MultipartFormDataContent itself.
          contentType = "multipart/form-data";
          multipartFormContent = await GetDocumentBinaries(properties);
        }

        var handler = new HttpClientHandler();

        // Credentials are set only when a username is given. An empty password is still passed
        // with it.
        if (!string.IsNullOrEmpty(basicAuthUsername))
        {
          handler.Credentials = new NetworkCredential(basicAuthUsername, basicAuthPassword);
        }
        
        HttpClient client = new HttpClient(handler);
        // Turning off Expect: 100-continue makes the client send the body at once, without waiting
        // for an interim reply from the server.
        client.DefaultRequestHeaders.ExpectContinue = false;

        using (var request = new HttpRequestMessage())
        {
          request.RequestUri = new Uri(url);
          // HttpRequestHeaders.Add throws for names that belong to content, such as Content-Type,
          // so such a header ends the action as Fail.
          foreach (var header in customHeaders)
          {
            request.Headers.Add(header.Key, header.Value);
          }

          if (sendAccessToken)
          {
            // The bearer token comes from the "AccessToken" claim of the current principal. If
            // that claim is missing, no Authorization header is added and no error is raised.
            var accessClaim =  System.Security.Claims.ClaimsPrincipal.Current.FindFirst("AccessToken");
            if (accessClaim != null)
            {
              request.Headers.Add("Authorization", "Bearer " + accessClaim.Value);
            }
          }
         
          if (bodyFound && !useMultiPart)
          {
            request.Content = new StringContent(body, Encoding.UTF8, contentType);
          }

          if (useMultiPart)
          {
            request.Content = multipartFormContent;
          }

          // The validation above guarantees that exactly one branch matches. PATCH is built from
          // its name with new HttpMethod.
          if (string.Equals(httpMethod, "GET", StringComparison.OrdinalIgnoreCase))
          {
            request.Method = HttpMethod.Get; 
          }
          else if (string.Equals(httpMethod, "POST", StringComparison.OrdinalIgnoreCase))
          {
            request.Method = HttpMethod.Post;
          }
          else if (string.Equals(httpMethod, "PUT", StringComparison.OrdinalIgnoreCase))
          {
            request.Method = HttpMethod.Put;
          }
          else if (string.Equals(httpMethod, "PATCH", StringComparison.OrdinalIgnoreCase))
          {
            request.Method = new HttpMethod("PATCH");
          }

          // SendAsync does not throw on 4xx or 5xx codes. Such codes are recorded in the status
          // output, and the result is still Success.
          using (var responseMessage = await client.SendAsync(request))
          {
            var outputs = new List<ActionOutput>();

            // Value holds the HttpStatusCode enum itself, not its number or text.
            var status = new ActionOutput { ID = m_OutputHttpStatus, Name = HTTPSTATUS, Value = responseMessage.StatusCode };
            outputs.Add(status);

            var response = new ActionOutput { ID = m_OutputResponse, Name = RESPONSE };
            // When the response has no content, the Response output is still added, with its Value
            // left unset.
            if (responseMessage.Content != null)
            {
              using (var responseStream = await responseMessage.Content.ReadAsStreamAsync())
              {
                if (responseStream != null)
                {
                  using (var reader = new System.IO.StreamReader(responseStream))
                  {
                    response.Value = await reader.ReadToEndAsync();
                  }
                }
              }
            }
            outputs.Add(response);

            actionResult.Outputs = outputs;
          }
          // Reaching this line means a response was received, whatever its status code.
          actionResult.Result = ActionResultType.Success;
        }
      }
      catch (Exception Ex)
      {
        // Every failure, including an invalid URI and network errors, is reported as a message and
        // a Fail result instead of being rethrown.
        properties.AddMessage(Ex.Message, "REST Action Error");
        actionResult.Result = ActionResultType.Fail;
      }

      return actionResult;
    }

    /// <summary>
    /// Each document becomes one part. Its form name is DisplayName, its file name is DisplayName
    /// plus Extension, and its content type is looked up from the extension. For example,
    /// DisplayName "Invoice" with ".pdf" gives name "Invoice" and file name "Invoice.pdf".
    /// </summary>
    private async Task<MultipartFormDataContent> GetDocumentBinaries(ActionProperties properties)
    {
      var multipartContent = new MultipartFormDataContent();
      foreach (var doc in properties.Documents)
      {
        // The document streams are handed to StreamContent, so they are read when the request is
        // sent, not here.
        var part = new StreamContent(await properties.GetDocumentStreamAsync(doc));
        var contentType = Cybevex.Common.MimeHelper.GetMimeType(doc.Extension);

        part.Headers.ContentType = new System.Net.Http.Headers.MediaTypeHeaderValue(contentType);
        multipartContent.Add(part, doc.DisplayName, doc.DisplayName + doc.Extension);
      }
      return multipartContent;
    }

    /// <summary>
    /// Reads the whole document as text. StreamReader detects a byte order mark and otherwise
    /// decodes as UTF-8. Both the reader and the stream are disposed before the text is returned.
    /// </summary>
    private async Task<string> GetDocumentTextAsync(ActionProperties properties, Document document)
    {
      using (var fileStream = await properties.GetDocumentStreamAsync(document))
      {
        using (var sr = new System.IO.StreamReader(fileStream))
        {
          return sr.ReadToEnd();
        }
      }
    }

    /// <summary>
    /// The action can be run by the engine.
    /// </summary>
    public override bool SupportsRun()
    {
      return true;
    }
    
    /// <summary>
    /// The action has no custom user interface, so configuration relies on the inputs declared
    /// above.
    /// </summary>
    public override bool SupportsUI()
    {
      return false;
    }
  }
}
