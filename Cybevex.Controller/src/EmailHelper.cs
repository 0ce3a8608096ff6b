/*
 * Builds and sends HTML mail through SmtpClient, then records a transaction log entry for the
 * number of addresses accepted. Both senders take the message from CreateMailMessage, which skips
 * any address that MailAddressCollection rejects instead of failing and counts only the accepted
 * ones through a ref counter. The log entry is written only after the send returns without error.
 * It is skipped for the "Transaction Log" type and for business units without a transactional
 * license.
 */
using System;
using System.Net.Mail;
using System.Threading.Tasks;
using System.Collections.Generic;
using System.Text;

namespace Cybevex.Controller
{
    public class EmailHelper
    {
        /// <summary>
        /// Send email with all the parameters and attachments
        /// </summary>
        /// <param name="toAddress">
        /// Delimited ‘;’
        /// </param>
        public static void SendEmail(string emailType, Guid id, string subject, string toAddress, string fromAddress, string fromDisplayName, string body, Guid businessUnitGuid, Guid projectGuid)
        {
            // Change the seperator to ';'
            toAddress = toAddress.Replace(',', ';');
            string[] Addresses = toAddress.Split(';');

            // This path sets no CC, BCC, reply-to, headers or attachments.
            SendEmail(emailType, id, subject, Addresses, null, null, fromAddress, fromDisplayName, body, null, null, null, businessUnitGuid, projectGuid);
        }

        /// <summary>
        /// Send email with all the parameters and attachments
        /// </summary>
        /// <param name="headers">
        /// user added headers with name and value
        /// </param>
        public static void SendEmail(string emailType, Guid id, string subject, string[] toAddresses, string[] ccAddresses, string[] bccAddresses, string fromAddress, string fromDisplayName, string body, string replyTo, IDictionary<string, string> headers, List<System.Net.Mail.Attachment> attachments, Guid businessUnitGuid, Guid projectGuid)
        {
            int numAddressees = 0;
            // After the message is built, numAddressees holds the count of addresses that were
            // actually added across To, CC and BCC.
            using (var emailMsg = CreateMailMessage(emailType, subject, toAddresses, ccAddresses, bccAddresses, fromAddress, fromDisplayName, body, replyTo, headers, attachments, businessUnitGuid, projectGuid, ref numAddressees))
            {
                // The parameterless SmtpClient takes its host and delivery settings from
                // application configuration.
                using (var emailMail = new SmtpClient())
                {
                    emailMail.Send(emailMsg);
                }

                // Disposing emailMsg at the end of this block also disposes the attachments passed
                // in, so callers must not reuse them.
                if (emailType != "Transaction Log" && LicenseController.HasTransactionalLicense(businessUnitGuid))
                {
                    TransactionLogController.InsertEmailLog(emailType, id, numAddressees, businessUnitGuid, projectGuid);
                }
            }
        }

        /// <summary>
        /// Send email with all the parameters and attachments
        /// </summary>
        /// <param name="headers">
        /// user added headers with name and value
        /// </param>
        public static async Task SendEmailAsync(string emailType, Guid id, string subject, string[] toAddresses, string[] ccAddresses, string[] bccAddresses, string fromAddress, string fromDisplayName, string body, string replyTo, IDictionary<string, string> headers, List<System.Net.Mail.Attachment> attachments, Guid businessUnitGuid, Guid projectGuid)
        {
            int numAddressees = 0;
            // Same flow as SendEmail but with an awaited send. The log entry is written only once
            // the send completes.
            using (var mail = CreateMailMessage(emailType, subject, toAddresses, ccAddresses, bccAddresses, fromAddress, fromDisplayName, body, replyTo, headers, attachments, businessUnitGuid, projectGuid, ref numAddressees))
            {
                using (var emailMail = new SmtpClient())
                {
                    await emailMail.SendMailAsync(mail);
                }

                if (emailType != "Transaction Log" && LicenseController.HasTransactionalLicense(businessUnitGuid))
                {
                    TransactionLogController.InsertEmailLog(emailType, id, numAddressees, businessUnitGuid, projectGuid);
                }
            }
        }

        /// <summary>
        /// toAddresses must not be null, unlike the CC and BCC arrays. The sender, reply-to and
        /// header values are not wrapped in try, so an invalid one throws out of this method.
        /// </summary>
        private static MailMessage CreateMailMessage(string emailType, string subject, string[] toAddresses, string[] ccAddresses, string[] bccAddresses, string fromAddress, string fromDisplayName, string body, string replyTo, IDictionary<string, string> headers, List<System.Net.Mail.Attachment> attachments, Guid businessUnitGuid, Guid projectGuid, ref int numAddressees)
        {
            var emailMsg = new MailMessage();

            emailMsg.Subject = subject;
            emailMsg.From = new MailAddress(fromAddress, fromDisplayName);
            emailMsg.IsBodyHtml = true;
            emailMsg.BodyEncoding = Encoding.UTF8;

            foreach (var address in toAddresses)
            {
                //Some clients define To,CC,BCC random. To avoid exception we are using try,catch 
                try
                {
                    emailMsg.To.Add(address);
                    numAddressees += 1;
                }
                catch
                {
                }
            }

            if (ccAddresses != null)
            {
                foreach (var address in ccAddresses)
                {
                    try
                    {
                        // When the To array is empty, CC addresses are added to To instead, so the
                        // message still has a primary recipient. The check uses the array length,
                        // not how many To adds succeeded.
                        if (toAddresses.Length == 0)
                        {
                            emailMsg.To.Add(address);
                        }
                        else
                        {
                            emailMsg.CC.Add(address);
                        }
                        numAddressees += 1;
                    }
                    catch
                    {
                    }
                }
            }

            if (bccAddresses != null)
            {
                foreach (var address in bccAddresses)
                {
                    //Some clients define To,CC,BCC random. To avoid exception we are using try,catch 
                    try
                    {
                        emailMsg.Bcc.Add(address);
                        numAddressees += 1;
                    }
                    catch
                    {
                    }
                }
            }

            if (headers != null)
            {
                foreach (var header in headers)
                {
                    // Headers are added without a try, so an invalid header name or value throws.
                    emailMsg.Headers.Add(header.Key, header.Value);
                }
            }
            emailMsg.Body = body;

            if (!string.IsNullOrEmpty(replyTo))
            {
                emailMsg.ReplyToList.Add(new MailAddress(replyTo));
            }

            if (attachments != null)
            {
                foreach (Attachment myAttachment in attachments)
                {
                    emailMsg.Attachments.Add(myAttachment);
                }
            }

            return emailMsg;
        }
    }
}
