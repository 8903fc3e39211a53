/*
 * Queues outgoing email through stored procedures in the main database, builds messages from
 * database templates, and manages template and attachment records. Plain, status and error sends
 * go straight to one of three private QueueMessage overloads, which turn missing values into NULL
 * parameters and run a queueing procedure. The template senders first query the templates that
 * match their filters and fetch each matching template's rows. They then take the HTML body, or
 * the text body when the HTML one is empty, optionally swap in translated text, and substitute
 * caller variables into body and subject. Finally they store any attachments and queue one message
 * per template row whose program fits. The template senders return 0, 1 or 2 instead of throwing,
 * while the private lookup helpers rethrow; the class keeps no state, and every database call uses
 * the main connection string from the configuration utilities.
 */
using System.Collections;
using System.Collections.Generic;
using System.Data;
using System.Data.SqlClient;
using System.Text;
using BRIDATOR.Configuration;
using BRIDATOR.Data;

namespace BRIDATOR.Utilities;

/// <summary>
/// Has no fields, and every member apart from the constructor is static, so callers use the type
/// directly and nothing is shared between calls except the database itself.
/// </summary>
public class Email
{
    /// <summary>
    /// Does nothing; no member reads instance state, so an instance adds nothing over calling the
    /// static members.
    /// </summary>
    public Email()
    {
    }

    /// <summary>
    /// Queues one message through dbo.EMAIL_QueueMessage. A programId of 0 and any null or empty
    /// string are sent as NULL. Each string parameter is sized to bridator length plus one.
    /// </summary>
    private static void QueueMessage(long programId, long applicationId,
        string toDescription, string toEmail, string fromDescription,
        string fromEmail, string subject, string textMessage, string htmlMessage, short type)
    {
        // One slot per procedure parameter. Each slot is filled on both branches of its test
        // below, so no empty entry reaches ExecuteNonQuery.
        SqlParameter[] spParam = new SqlParameter[10];

        // The application id is always sent as given, even when it is 0; only the program id gets
        // the 0-to-NULL treatment.
        spParam[0] = SqlHelper.MakeParam("@ApplicationId", SqlDbType.BigInt, 8, applicationId);
        spParam[1] = SqlHelper.MakeParam("@Type", SqlDbType.SmallInt, 2, type);

        if (programId != 0)
        {
            spParam[2] = SqlHelper.MakeParam("@ProgramId", SqlDbType.BigInt, 8, programId);
        }
        else
        {
            spParam[2] = SqlHelper.MakeParam("@ProgramId", SqlDbType.BigInt, 8, System.DBNull.Value);
        }

        // An empty string takes the same branch as null, so the procedure cannot tell an empty
        // address from a missing one.
        if (toEmail != null && toEmail.Length > 0)
        {
            // For example, a 17-character address is declared as NVarChar(18), so the declared
            // size follows each value rather than a fixed column width.
            spParam[3] = SqlHelper.MakeParam("@ToEmail", SqlDbType.NVarChar, toEmail.Length + 1, toEmail);
        }
        else
        {
            // NULL values are declared with size 0; the size only matters for the non-null branch.
            spParam[3] = SqlHelper.MakeParam("@ToEmail", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }

        if (toDescription != null && toDescription.Length > 0)
        {
            spParam[4] = SqlHelper.MakeParam("@ToDescription", SqlDbType.NVarChar, toDescription.Length + 1, toDescription);

        }
        else
        {
            spParam[4] = SqlHelper.MakeParam("@ToDescription", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        if (fromEmail != null && fromEmail.Length > 0)
        {
            spParam[5] = SqlHelper.MakeParam("@FromEmail", SqlDbType.NVarChar, fromEmail.Length + 1, fromEmail);
        }
        else
        {
            spParam[5] = SqlHelper.MakeParam("@FromEmail", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        if (fromDescription != null && fromDescription.Length > 0)
        {
            spParam[6] = SqlHelper.MakeParam("@FromDescription", SqlDbType.NVarChar, fromDescription.Length + 1, fromDescription);
        }
        else
        {

            spParam[6] = SqlHelper.MakeParam("@FromDescription", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        if (subject != null && subject.Length > 0)
        {
            spParam[7] = SqlHelper.MakeParam("@Subject", SqlDbType.NVarChar, subject.Length + 1, subject);
        }
        else
        {
            spParam[7] = SqlHelper.MakeParam("@Subject", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        if (textMessage != null && textMessage.Length > 0)
        {
            spParam[8] = SqlHelper.MakeParam("@TextMessage", SqlDbType.NVarChar, textMessage.Length + 1, textMessage);
        }
        else
        {
            spParam[8] = SqlHelper.MakeParam("@TextMessage", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        if (htmlMessage != null && htmlMessage.Length > 0)
        {
            spParam[9] = SqlHelper.MakeParam("@HTMLMessage", SqlDbType.NVarChar, htmlMessage.Length + 1, htmlMessage);
        }
        else
        {
            spParam[9] = SqlHelper.MakeParam("@HTMLMessage", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }

        // There is no try block, so any database failure reaches the caller: SendEmail, SendStatus
        // and SendError surface it, while the template senders catch it and return 2.
        SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "dbo.EMAIL_QueueMessage", spParam);
    }


    /// <summary>
    /// Adds a BCC address and a template id to the ten-parameter form, uses the i-prefixed
    /// parameter names, and runs the EMAIL10_1_QueueMessage procedure. SendEmailsBasedOnTemplate
    /// and SendSampleEmailsBasedOnSystemTemplate use this overload.
    /// </summary>
    private static void QueueMessage(long programId, long applicationId,
            string toDescription, string toEmail, string fromDescription,
            string fromEmail, string subject, string textMessage, string htmlMessage, short type, string BCCEmail, long TemplateID)
    {
        // Twelve slots: the ten shared with the first overload, plus BCC at index 10 and template
        // id at index 11.
        SqlParameter[] spParam = new SqlParameter[12];

        // The parameter names here carry an i prefix, unlike the first overload; they must match
        // the procedure this overload calls, not the one used by the first overload.
        spParam[0] = SqlHelper.MakeParam("@iApplicationId", SqlDbType.BigInt, 8, applicationId);
        spParam[1] = SqlHelper.MakeParam("@iType", SqlDbType.SmallInt, 2, type);

        if (programId != 0)
        {
            spParam[2] = SqlHelper.MakeParam("@iProgramId", SqlDbType.BigInt, 8, programId);
        }
        else
        {
            spParam[2] = SqlHelper.MakeParam("@iProgramId", SqlDbType.BigInt, 8, System.DBNull.Value);
        }

        // The same null-or-empty rule as the first overload applies to every string parameter
        // here.
        if (toEmail != null && toEmail.Length > 0)
        {
            spParam[3] = SqlHelper.MakeParam("@iToEmail", SqlDbType.NVarChar, toEmail.Length + 1, toEmail);
        }
        else
        {
            spParam[3] = SqlHelper.MakeParam("@iToEmail", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }

        if (toDescription != null && toDescription.Length > 0)
        {
            spParam[4] = SqlHelper.MakeParam("@iToDescription", SqlDbType.NVarChar, toDescription.Length + 1, toDescription);

        }
        else
        {
            spParam[4] = SqlHelper.MakeParam("@iToDescription", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        if (fromEmail != null && fromEmail.Length > 0)
        {
            spParam[5] = SqlHelper.MakeParam("@iFromEmail", SqlDbType.NVarChar, fromEmail.Length + 1, fromEmail);
        }
        else
        {
            spParam[5] = SqlHelper.MakeParam("@iFromEmail", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        if (fromDescription != null && fromDescription.Length > 0)
        {
            spParam[6] = SqlHelper.MakeParam("@iFromDescription", SqlDbType.NVarChar, fromDescription.Length + 1, fromDescription);
        }
        else
        {

            spParam[6] = SqlHelper.MakeParam("@iFromDescription", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        if (subject != null && subject.Length > 0)
        {
            spParam[7] = SqlHelper.MakeParam("@iSubject", SqlDbType.NVarChar, subject.Length + 1, subject);
        }
        else
        {
            spParam[7] = SqlHelper.MakeParam("@iSubject", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        if (textMessage != null && textMessage.Length > 0)
        {
            spParam[8] = SqlHelper.MakeParam("@iTextMessage", SqlDbType.NVarChar, textMessage.Length + 1, textMessage);
        }
        else
        {
            spParam[8] = SqlHelper.MakeParam("@iTextMessage", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        if (htmlMessage != null && htmlMessage.Length > 0)
        {
            spParam[9] = SqlHelper.MakeParam("@iHTMLMessage", SqlDbType.NVarChar, htmlMessage.Length + 1, htmlMessage);
        }
        else
        {
            spParam[9] = SqlHelper.MakeParam("@iHTMLMessage", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }

        // Template senders pass the BCCEmail column through ToString, and a DBNull cell turns into
        // an empty string, so a template without BCC reaches this branch and is sent as NULL.
        if (BCCEmail != null && BCCEmail.Length > 0)
        {
            spParam[10] = SqlHelper.MakeParam("@iBCCEmail", SqlDbType.NVarChar, BCCEmail.Length + 1, BCCEmail);
        }
        else
        {
            spParam[10] = SqlHelper.MakeParam("@iBCCEmail", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        // The template id gets no 0-to-NULL mapping; whatever value the caller passes, including
        // 0, is sent.
        spParam[11] = SqlHelper.MakeParam("@iEmailTemplateID", SqlDbType.BigInt, 8, TemplateID);

        // This is the only queue call in the class whose procedure name has no dbo prefix.
        SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "EMAIL10_1_QueueMessage", spParam);
    }

    /// <summary>
    /// Extends the twelve-parameter form with an attachment id list and a language code, and runs
    /// dbo.Email10_1_QueueMessageWithAttachments. SendTemplateEmails and SendTemplateEmails2 queue
    /// through this overload.
    /// </summary>
    private static void QueueMessage(long programId, long applicationId,
            string toDescription, string toEmail, string fromDescription,
            string fromEmail, string subject, string textMessage, string htmlMessage, short type, string BCCEmail, long TemplateID, string AttachmentIDList, string language)
    {
        // Fourteen slots; indexes 12 and 13 hold the attachment list and the language code.
        SqlParameter[] spParam = new SqlParameter[14];

        spParam[0] = SqlHelper.MakeParam("@iApplicationId", SqlDbType.BigInt, 8, applicationId);
        spParam[1] = SqlHelper.MakeParam("@iType", SqlDbType.SmallInt, 2, type);

        if (programId != 0)
        {
            spParam[2] = SqlHelper.MakeParam("@iProgramId", SqlDbType.BigInt, 8, programId);
        }
        else
        {
            spParam[2] = SqlHelper.MakeParam("@iProgramId", SqlDbType.BigInt, 8, System.DBNull.Value);
        }

        if (toEmail != null && toEmail.Length > 0)
        {
            spParam[3] = SqlHelper.MakeParam("@iToEmail", SqlDbType.NVarChar, toEmail.Length + 1, toEmail);
        }
        else
        {
            spParam[3] = SqlHelper.MakeParam("@iToEmail", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }

        if (toDescription != null && toDescription.Length > 0)
        {
            spParam[4] = SqlHelper.MakeParam("@iToDescription", SqlDbType.NVarChar, toDescription.Length + 1, toDescription);

        }
        else
        {
            spParam[4] = SqlHelper.MakeParam("@iToDescription", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        if (fromEmail != null && fromEmail.Length > 0)
        {
            spParam[5] = SqlHelper.MakeParam("@iFromEmail", SqlDbType.NVarChar, fromEmail.Length + 1, fromEmail);
        }
        else
        {
            spParam[5] = SqlHelper.MakeParam("@iFromEmail", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        if (fromDescription != null && fromDescription.Length > 0)
        {
            spParam[6] = SqlHelper.MakeParam("@iFromDescription", SqlDbType.NVarChar, fromDescription.Length + 1, fromDescription);
        }
        else
        {

            spParam[6] = SqlHelper.MakeParam("@iFromDescription", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        if (subject != null && subject.Length > 0)
        {
            spParam[7] = SqlHelper.MakeParam("@iSubject", SqlDbType.NVarChar, subject.Length + 1, subject);
        }
        else
        {
            spParam[7] = SqlHelper.MakeParam("@iSubject", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        if (textMessage != null && textMessage.Length > 0)
        {
            spParam[8] = SqlHelper.MakeParam("@iTextMessage", SqlDbType.NVarChar, textMessage.Length + 1, textMessage);
        }
        else
        {
            spParam[8] = SqlHelper.MakeParam("@iTextMessage", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        if (htmlMessage != null && htmlMessage.Length > 0)
        {
            spParam[9] = SqlHelper.MakeParam("@iHTMLMessage", SqlDbType.NVarChar, htmlMessage.Length + 1, htmlMessage);
        }
        else
        {
            spParam[9] = SqlHelper.MakeParam("@iHTMLMessage", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }

        if (BCCEmail != null && BCCEmail.Length > 0)
        {
            spParam[10] = SqlHelper.MakeParam("@iBCCEmail", SqlDbType.NVarChar, BCCEmail.Length + 1, BCCEmail);
        }
        else
        {
            spParam[10] = SqlHelper.MakeParam("@iBCCEmail", SqlDbType.NVarChar, 0, System.DBNull.Value);
        }
        spParam[11] = SqlHelper.MakeParam("@iEmailTemplateID", SqlDbType.BigInt, 8, TemplateID);
        // The attachment list is declared as VarChar(8000) whatever its length, unlike the other
        // strings here, whose size follows their length.
        if (string.IsNullOrEmpty(AttachmentIDList))
        {
            // No attachments means NULL rather than an empty string, so the procedure can tell
            // messages without attachments apart.
            spParam[12] = SqlHelper.MakeParam("@iEmailAttachementID", SqlDbType.VarChar, 8000, System.DBNull.Value);
        }
        else
        {
            spParam[12] = SqlHelper.MakeParam("@iEmailAttachementID", SqlDbType.VarChar, 8000, AttachmentIDList);
        }

        // The language is sent as Char(3), the same size the translation lookup uses for its code.
        // When CheckForAvailableLanguage found no candidate, the caller passes an empty string,
        // and that lands in the NULL branch.
        if (language != null && language.Length > 0)
        {
            spParam[13] = SqlHelper.MakeParam("@iLanguageCode", SqlDbType.Char, 3, language);
        }
        else
        {
            // As with the strings above, NULL is declared with size 0.
            spParam[13] = SqlHelper.MakeParam("@iLanguageCode", SqlDbType.Char, 0, System.DBNull.Value);
        }

        // This call also has no error handling here; the template senders that use it catch the
        // failure and return 2.
        SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(), CommandType.StoredProcedure, "dbo.Email10_1_QueueMessageWithAttachments", spParam);
    }

    /// <summary>
    /// Queues a message for delivery.
    /// </summary>
    /// <param name="programId"></param>
    /// <param name="applicationId"></param>
    /// <param name="toDescription"></param>
    /// <param name="toEmail"></param>
    /// <param name="fromDescription"></param>
    /// <param name="fromEmail"></param>
    /// <param name="subject"></param>
    /// <param name="textMessage"></param>
    /// <param name="htmlMessage"></param>
    public static void SendEmail(long programId, long applicationId,
        string toDescription, string toEmail, string fromDescription,
        string fromEmail, string subject, string textMessage, string htmlMessage)
    {
        // Plain messages are queued with type 0, through the ten-parameter procedure without BCC
        // or template id. Empty arguments become NULL there.
        QueueMessage(programId, applicationId, toDescription, toEmail,
            fromDescription, fromEmail, subject, textMessage, htmlMessage, 0);
    }

    /// <summary>
    /// Queues a status message for sending.
    /// </summary>
    /// <param name="statusSummary"></param>
    /// <param name="statusMessage"></param>
    public static void SendStatus(long programId, long applicationId,
        string statusSummary, string statusMessage)
    {
        // Status messages use type 1 and a fixed recipient description. They have no recipient
        // address or sender, so both are NULL, and the status text goes into the HTML body while
        // the text body is NULL.
        QueueMessage(programId, applicationId, "BRIDATOR Support", null, null, null, statusSummary, null, statusMessage, 1);
    }

    /// <summary>
    /// Queues a status message for sending.
    /// </summary>
    /// <param name="statusSummary"></param>
    /// <param name="statusMessage"></param>
    /// <param name="emailTo"></param>
    public static void SendStatus(long programId, long applicationId,
        string statusSummary, string statusMessage, string emailTo)
    {
        // Same as the overload above, but with a recipient address. A null or empty emailTo gives
        // exactly the same queued row as that overload.
        QueueMessage(programId, applicationId, "BRIDATOR Support", emailTo, null, null, statusSummary, null, statusMessage, 1);
    }

    /// <summary>
    /// Queues an error message for sending.
    /// </summary>
    public static void SendError(long programId, long applicationId,
        string errorSummary, string errorMessage)
    {
        // Error messages follow the status layout but with type 2, so the queue can tell them
        // apart from status (1) and plain (0) messages.
        QueueMessage(programId, applicationId, "BRIDATOR Support", null, null, null, errorSummary, null, errorMessage, 2);
    }
    /// <summary>
    /// Queues an error message for sending.
    /// </summary>
    /// <param name="programId"></param>
    /// <param name="applicationId"></param>
    /// <param name="errorSummary"></param>
    /// <param name="errorMessage"></param>
    /// <param name="emailTo"></param>
    public static void SendError(long programId, long applicationId,
        string errorSummary, string errorMessage, string emailTo)
    {
        // Error variant with a recipient address; a null or empty emailTo falls back to NULL
        // exactly as in the overload above.
        QueueMessage(programId, applicationId, "BRIDATOR Support", emailTo, null, null, errorSummary, null, errorMessage, 2);
    }

    /// <summary>
    /// Uses a database template to send an Email.
    /// </summary>
    /// <param name="ApplicationID">Application for which the Email is send</param>
    /// <param name="Type">The type of Email to be send</param>
    /// <param name="ChannelID">The channel for which the Email is send</param>
    /// <param name="ProgramID">The program for which the Email is send</param>
    /// <param name="Variables">A list of variables and their values</param>
    /// <param name="ToEmail">The Email</param>
    /// <param name="ToDescription">The receipiend of the email's name</param>
    /// <param name="CurrentUserID">The current user responsible for the send message</param>
    /// <returns>int - 0 if OK, 1 - if no template was found, 2 is error</returns>
    public static int SendEmailsBasedOnTemplate(long ApplicationID, int Type, long ChannelID,
        long ProgramID, SortedList Variables, string ToEmail, string ToDescription, long CurrentUserID)
    {
        // Starts at 1, meaning no template. It becomes 0 once any returned template matches Type,
        // and becomes 2 on any exception, even if some messages were already queued before the
        // failure.
        int iRet = 1;
        try
        {
            DataSet dataSet = null;
            SqlParameter[] spParameters = new SqlParameter[3];
            // Only positive ids are sent; 0 and negative values become NULL, so the query is not
            // narrowed by channel.
            if (ChannelID > 0)
            {
                spParameters[0] = SqlHelper.MakeParam("@iChannelID", SqlDbType.BigInt, 8, ChannelID);
            }
            else
            {
                spParameters[0] = SqlHelper.MakeParam("@iChannelID", SqlDbType.BigInt, 0, System.DBNull.Value);
            }
            if (ProgramID > 0)
            {
                spParameters[1] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 8, ProgramID);
            }
            else
            {
                spParameters[1] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 0, System.DBNull.Value);
            }
            // Type is an int but is declared here as BigInt. A Type of 0 or below sends NULL, yet
            // the match below still compares against the original value.
            if (Type > 0)
            {
                // With Type 3, for example, the parameter carries 3 and only rows whose Type
                // column converts to 3 are used below.
                spParameters[2] = SqlHelper.MakeParam("@iType", SqlDbType.BigInt, 8, Type);
            }
            else
            {
                spParameters[2] = SqlHelper.MakeParam("@iType", SqlDbType.BigInt, 0, System.DBNull.Value);
            }
            // Lists the candidate templates for the channel, program and type filters; each row
            // must carry Type and EmailTemplateID columns for the loop below.
            dataSet = SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
                CommandType.StoredProcedure, "Email10_1_QueryEmailTemplates", spParameters);
            // Every row is examined, so two matching templates both get rendered and queued; the
            // same recipient then receives one message per template row that passes the program
            // filter.
            for (int i = 0; i < dataSet.Tables[0].Rows.Count; i++)
            {
                // The row's Type is converted to Int16 before comparing it with the int argument;
                // rows of any other type are skipped, whatever the procedure returned.
                if (Type == System.Convert.ToInt16(dataSet.Tables[0].Rows[i]["Type"]))
                {
                    //Found Template
                    DataSet dataSetTemplate = GetEmailTemplate2(System.Convert.ToInt64(dataSet.Tables[0].Rows[i]["EmailTemplateID"]));
                    // Success is recorded as soon as a template matches, before anything is
                    // queued. A match whose rows all fail the program filter still returns 0.
                    iRet = 0;

                    // The body comes from the first template row only, while the sender, subject
                    // and BCC are read separately for every row in the loop below.
                    var sbMessage = new StringBuilder(dataSetTemplate.Tables[0].Rows[0]["HTMLMessage"].ToString());
                    bool isHtml = true;
                    // An empty HTML body, including a NULL column, which ToString turns into an
                    // empty string, switches to the text body. isHtml then decides which
                    // QueueMessage argument gets the body; the other gets an empty string and
                    // becomes NULL.
                    if (sbMessage.Length == 0)
                    {
                        // If the text body is also empty, an empty body is still queued; nothing
                        // here stops the send.
                        sbMessage = new StringBuilder(dataSetTemplate.Tables[0].Rows[0]["TextMessage"].ToString());
                        isHtml = false;
                    }

                    // Each pair is applied in the SortedList's key order. Substitution is done
                    // once per matching template, before the row loop, so every row shares the
                    // same rendered body. A null value makes ToString throw, which ends in a
                    // return of 2.
                    for (int l = 0; l < Variables.Count; l++)
                    {
                        TemplateHelper.ReplaceVariable(sbMessage, Variables.GetKey(l).ToString(), Variables.GetByIndex(l).ToString());
                    }

                    // One template can return several rows; each row is a candidate message with
                    // its own sender, subject, BCC and program.
                    for (int j = 0; j < dataSetTemplate.Tables[0].Rows.Count; j++)
                    {
                        long templateProgramId;
                        // A NULL ProgramID marks a row that is not tied to a program; it is held
                        // as 0 so the filter below can treat it as generic.
                        if (dataSetTemplate.Tables[0].Rows[j]["ProgramID"] == System.DBNull.Value)
                        {
                            templateProgramId = 0;
                        }
                        else
                        {
                            templateProgramId = System.Convert.ToInt64(dataSetTemplate.Tables[0].Rows[j]["ProgramID"]);
                        }

                        // For ProgramID 7: a row for program 7 passes, a generic row (0) passes,
                        // and a row for program 9 is skipped. When ProgramID is 0, every row
                        // passes.
                        if (ProgramID == 0 || ProgramID == templateProgramId || templateProgramId == 0)
                        {
                            //Queue Messages
                            string fromDescription = dataSetTemplate.Tables[0].Rows[j]["FromDescription"].ToString();
                            string fromEmail = dataSetTemplate.Tables[0].Rows[j]["FromEmail"].ToString();

                            // The subject is rebuilt and substituted for each row, since rows can
                            // have different subjects.
                            var sbSubject = new StringBuilder(dataSetTemplate.Tables[0].Rows[j]["Subject"].ToString());

                            for (int k = 0; k < Variables.Count; k++)
                            {
                                TemplateHelper.ReplaceVariable(sbSubject, Variables.GetKey(k).ToString(), Variables.GetByIndex(k).ToString());
                            }

                            // A NULL BCC column becomes an empty string, which QueueMessage then
                            // sends as NULL.
                            string BCCEmail = dataSetTemplate.Tables[0].Rows[j]["BCCEmail"].ToString();
                            // The template id is taken from the template row and not from the
                            // query row; it goes to @iEmailTemplateID on the queued message.
                            long templateID = System.Convert.ToInt64(dataSetTemplate.Tables[0].Rows[j]["EmailTemplateID"]);

                            // Exactly one body argument is filled: the HTML branch passes an empty
                            // text body, and the other branch passes an empty HTML body, so the
                            // queue receives NULL for the unused one.
                            if (isHtml)
                            {
                                // The program queued is the row's program, not the caller's. A
                                // generic row therefore queues program 0, which becomes NULL, even
                                // when the caller named a program.
                                QueueMessage(templateProgramId, ApplicationID, ToDescription, ToEmail, 
                                    fromDescription, fromEmail, sbSubject.ToString(), "", sbMessage.ToString(), 0, BCCEmail, templateID);
                            }
                            else
                            {
                                // The plain-text branch keeps the same argument order; the
                                // rendered body moves to the textMessage position.
                                QueueMessage(templateProgramId, ApplicationID, ToDescription, ToEmail, 
                                    fromDescription, fromEmail, sbSubject.ToString(), sbMessage.ToString(), "", 0, BCCEmail, templateID);
                            }
                        }
                    }
                }
            }
        }
        catch
        {
            // Every exception is caught, whether from the query, a template fetch, substitution or
            // queueing; it is reported only through the 2 returned.
            iRet = 2;
        }

        return iRet;
    }

    /// <summary>
    /// Uses a database template to send an Email.
    /// Resorts to function with no variables.
    /// </summary>
    /// <param name="ApplicationID"></param>
    /// <param name="Type"></param>
    /// <param name="ChannelID"></param>
    /// <param name="ProgramID"></param>
    /// <param name="ToEmail"></param>
    /// <param name="ToDescription"></param>
    /// <param name="CurrentUserID"></param>
    /// <returns></returns>
    public static int SendEmailsBasedOnTemplate(long ApplicationID, int Type, long ChannelID,
        long ProgramID, string ToEmail, string ToDescription, long CurrentUserID)
    {
        // An empty list makes both substitution loops do nothing, so any placeholders in the
        // template are queued unchanged.
        SortedList sl = new SortedList();
        // The return code is that of the full overload: 0, 1 or 2.
        return SendEmailsBasedOnTemplate(ApplicationID, Type, ChannelID,
        ProgramID, sl, ToEmail, ToDescription, CurrentUserID);
    }

    /// <summary>
    /// Uses a database template to send an Email.
    /// </summary>
    /// <param name="ApplicationID">Application for which the Email is send</param>
    /// <param name="Type">The type of Email to be send</param>
    /// <param name="ChannelID">The channel for which the Email is send</param>
    /// <param name="ProgramID">The program for which the Email is send</param>
    /// <param name="Variables">A list of variables and their values</param>
    /// <param name="ToEmail">The Email</param>
    /// <param name="ToDescription">The receipiend of the email's name</param>
    /// <param name="CurrentUserID">The current user responsible for the send message</param>
    /// <returns>int - 0 if OK, 1 - if no template was found, 2 is error</returns>
    public static int SendEmailsBasedOnTemplate(long ApplicationID, int Type,
        long ChannelID, long ProgramID, SortedList Variables,
        string ToEmail, string ToDescription, long CurrentUserID, long InstitutionTypeID)
    {
        // Same flow as the overload without InstitutionTypeID. The differences are an extra
        // filter, a different query procedure, a different SQL type for Type, and a null check on
        // the result.
        int iRet = 1;
        try
        {
            DataSet dataSet = null;
            // Four filters; InstitutionTypeID occupies index 2, and Type moves to index 3.
            SqlParameter[] spParameters = new SqlParameter[4];
            if (ChannelID > 0)
            {
                spParameters[0] = SqlHelper.MakeParam("@iChannelID", SqlDbType.BigInt, 8, ChannelID);
            }
            else
            {
                spParameters[0] = SqlHelper.MakeParam("@iChannelID", SqlDbType.BigInt, 0, System.DBNull.Value);
            }
            if (ProgramID > 0)
            {
                spParameters[1] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 8, ProgramID);
            }
            else
            {
                spParameters[1] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 0, System.DBNull.Value);
            }
            // As with channel and program, only positive institution type ids narrow the query; 0
            // or below sends NULL.
            if (InstitutionTypeID > 0)
            {
                spParameters[2] = SqlHelper.MakeParam("@iInstitutionTypeID", SqlDbType.BigInt, 8, InstitutionTypeID);
            }
            else
            {
                spParameters[2] = SqlHelper.MakeParam("@iInstitutionTypeID", SqlDbType.BigInt, 0, System.DBNull.Value);
            }
            // Unlike the other template queries, Type is sent as Int with size 4, both for a value
            // and for NULL.
            if (Type > 0)
            {
                // For Type 5, for example, the Int parameter carries 5; the row match below still
                // uses the Int16 conversion.
                spParameters[3] = SqlHelper.MakeParam("@iType", SqlDbType.Int, 4, Type);
            }
            else
            {
                spParameters[3] = SqlHelper.MakeParam("@iType", SqlDbType.Int, 4, System.DBNull.Value);
            }

            // Email11_1_QueryEmailTemplates is the query that takes the institution type; the
            // overload without it uses Email10_1_QueryEmailTemplates.
            dataSet = SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
                CommandType.StoredProcedure, "Email11_1_QueryEmailTemplates", spParameters);

            // A null result leaves iRet at 1, the same outcome as finding no matching template.
            if (dataSet != null)
            {
                for (int i = 0; i < dataSet.Tables[0].Rows.Count; i++)
                {
                    // Matching, body selection, substitution and program filtering below run
                    // exactly as in the overload without InstitutionTypeID.
                    if (Type == System.Convert.ToInt16(dataSet.Tables[0].Rows[i]["Type"]))
                    {
                        //Found Template
                        DataSet dataSetTemplate = GetEmailTemplate2(System.Convert.ToInt64(dataSet.Tables[0].Rows[i]["EmailTemplateID"]));
                        // As above, success is recorded before anything is queued.
                        iRet = 0;

                        var sbMessage = new StringBuilder(dataSetTemplate.Tables[0].Rows[0]["HTMLMessage"].ToString());
                        bool isHtml = true;
                        if (sbMessage.Length == 0)
                        {
                            sbMessage = new StringBuilder(dataSetTemplate.Tables[0].Rows[0]["TextMessage"].ToString());
                            isHtml = false;
                        }

                        for (int l = 0; l < Variables.Count; l++)
                        {
                            TemplateHelper.ReplaceVariable(sbMessage, Variables.GetKey(l).ToString(), Variables.GetByIndex(l).ToString());
                        }

                        for (int j = 0; j < dataSetTemplate.Tables[0].Rows.Count; j++)
                        {
                            long templateProgramId;
                            if (dataSetTemplate.Tables[0].Rows[j]["ProgramID"] == System.DBNull.Value)
                            {
                                templateProgramId = 0;
                            }
                            else
                            {
                                templateProgramId = System.Convert.ToInt64(dataSetTemplate.Tables[0].Rows[j]["ProgramID"]);
                            }

                            // Same program filter: a caller ProgramID of 0 accepts every row, and
                            // otherwise only rows for that program or generic rows pass.
                            if (ProgramID == 0 || ProgramID == templateProgramId || templateProgramId == 0)
                            {
                                //Queue Messages
                                string fromDescription = dataSetTemplate.Tables[0].Rows[j]["FromDescription"].ToString();
                                string fromEmail = dataSetTemplate.Tables[0].Rows[j]["FromEmail"].ToString();

                                var sbSubject = new StringBuilder(dataSetTemplate.Tables[0].Rows[j]["Subject"].ToString());

                                for (int k = 0; k < Variables.Count; k++)
                                {
                                    TemplateHelper.ReplaceVariable(sbSubject, Variables.GetKey(k).ToString(), Variables.GetByIndex(k).ToString());
                                }

                                string BCCEmail = dataSetTemplate.Tables[0].Rows[j]["BCCEmail"].ToString();
                                long templateID = System.Convert.ToInt64(dataSetTemplate.Tables[0].Rows[j]["EmailTemplateID"]);

                                if (isHtml)
                                {
                                    // Queued through the twelve-parameter overload, so no
                                    // attachments or language are sent.
                                    QueueMessage(templateProgramId, ApplicationID, ToDescription, ToEmail, 
                                        fromDescription, fromEmail, sbSubject.ToString(), "", sbMessage.ToString(), 0, BCCEmail, templateID);
                                }
                                else
                                {
                                    QueueMessage(templateProgramId, ApplicationID, ToDescription, ToEmail,
                                        fromDescription, fromEmail, sbSubject.ToString(), sbMessage.ToString(), "", 0, BCCEmail, templateID);
                                }
                            }
                        }
                    }
                }
            }
        }
        catch
        {
            // Any exception gives 2, including one thrown after some rows were already queued.
            iRet = 2;
        }

        return iRet;
    }

    /// <summary>
    /// Uses a system template to send an Email.
    /// </summary>
    /// <param name="ApplicationID">Application for which the Email is send</param>
    /// <param name="Type">The type of Email to be send</param>
    /// <param name="TemplateID">The template to be used</param>
    /// <param name="Variables">A list of variables and their values</param>
    /// <param name="ToEmail">The Email</param>
    /// <param name="ToDescription">The receipiend of the email's name</param>
    /// <param name="CurrentUserID">The current user responsible for the send message</param>
    /// <returns>int - 0 if OK, 1 - if no template was found, 2 is error</returns>
    public static int SendSampleEmailsBasedOnSystemTemplate(long ApplicationID,
        int Type, long TemplateID, SortedList Variables, string ToEmail,
        string ToDescription, long CurrentUserID)
    {
        // Starts at 1 and follows the same 0/1/2 convention as the other template senders.
        int iRet = 1;
        try
        {
            DataSet dataSet = null;
            SqlParameter[] spParameters = new SqlParameter[1];

            // The only filter is the template id; there is no channel, program or institution
            // filter in this path.
            spParameters[0] = SqlHelper.MakeParam("@EmailTemplateID", SqlDbType.BigInt, 8, TemplateID);

            // The sample query must also return Type and EmailTemplateID columns; rows whose Type
            // differs from the argument are ignored.
            dataSet = SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
                CommandType.StoredProcedure, "Email10_2_QuerySampleSystemEmailTemplates", spParameters);
            for (int i = 0; i < dataSet.Tables[0].Rows.Count; i++)
            {
                // Even though one template id was asked for, every returned row with the requested
                // Type is processed.
                if (Type == System.Convert.ToInt16(dataSet.Tables[0].Rows[i]["Type"]))
                {
                    //Found Template
                    DataSet dataSetTemplate = GetEmailTemplate(System.Convert.ToInt64(dataSet.Tables[0].Rows[i]["EmailTemplateID"]));
                    // This path fetches the template with GetEmailTemplate, which runs
                    // Email10_0_GetEmailTemplate, whereas the other senders use GetEmailTemplate2.
                    iRet = 0;

                    var sbMessage = new StringBuilder(dataSetTemplate.Tables[0].Rows[0]["HTMLMessage"].ToString());
                    bool isHtml = true;
                    if (sbMessage.Length == 0)
                    {
                        sbMessage = new StringBuilder(dataSetTemplate.Tables[0].Rows[0]["TextMessage"].ToString());
                        isHtml = false;
                    }

                    for (int l = 0; l < Variables.Count; l++)
                    {
                        TemplateHelper.ReplaceVariable(sbMessage, Variables.GetKey(l).ToString(), Variables.GetByIndex(l).ToString());
                    }

                    // There is no program filter here: every row of the fetched template is
                    // queued.
                    for (int j = 0; j < dataSetTemplate.Tables[0].Rows.Count; j++)
                    {
                        string fromDescription = dataSetTemplate.Tables[0].Rows[j]["FromDescription"].ToString();
                        string fromEmail = dataSetTemplate.Tables[0].Rows[j]["FromEmail"].ToString();

                        var sbSubject = new StringBuilder(dataSetTemplate.Tables[0].Rows[j]["Subject"].ToString());

                        for (int k = 0; k < Variables.Count; k++)
                        {
                            TemplateHelper.ReplaceVariable(sbSubject, Variables.GetKey(k).ToString(), Variables.GetByIndex(k).ToString());
                        }

                        string BCCEmail = dataSetTemplate.Tables[0].Rows[j]["BCCEmail"].ToString();
                        long templateID = System.Convert.ToInt64(dataSetTemplate.Tables[0].Rows[j]["EmailTemplateID"]);

                        if (isHtml)
                        {
                            // Program id 0 is passed, so every sample message is queued with a
                            // NULL program, whatever the template row holds.
                            QueueMessage(0, ApplicationID, ToDescription, ToEmail, fromDescription, fromEmail, sbSubject.ToString(), "", sbMessage.ToString(), 0, BCCEmail, templateID);
                        }
                        else
                        {
                            QueueMessage(0, ApplicationID, ToDescription, ToEmail, fromDescription, fromEmail, sbSubject.ToString(), sbMessage.ToString(), "", 0, BCCEmail, templateID);
                        }
                    }
                }
            }
        }
        catch
        {
            iRet = 2;
        }

        return iRet;
    }

    /// <summary>
    /// Uses a system template to send an Email
    /// Resorts to the function with no variables.
    /// </summary>
    /// <param name="ApplicationID"></param>
    /// <param name="Type"></param>
    /// <param name="TemplateID"></param>
    /// <param name="ToEmail"></param>
    /// <param name="ToDescription"></param>
    /// <param name="CurrentUserID"></param>
    /// <returns></returns>
    public static int SendSampleEmailsBasedOnSystemTemplate(long ApplicationID, int Type,
        long TemplateID, string ToEmail, string ToDescription, long CurrentUserID)
    {
        // An empty variable list leaves body and subject exactly as stored.
        SortedList sl = new SortedList();

        return SendSampleEmailsBasedOnSystemTemplate(ApplicationID, Type, TemplateID, sl,
            ToEmail, ToDescription, CurrentUserID);
    }

    /// <summary>
    /// Uses a database template to send an Email.
    /// </summary>
    /// <param name="ApplicationID">Application for which the Email is send</param>
    /// <param name="Type">The type of Email to be send</param>
    /// <param name="ChannelID">The channel for which the Email is send</param>
    /// <param name="ProgramID">The program for which the Email is send</param>
    /// <param name="Variables">A list of variables and their values</param>
    /// <param name="ToEmail">The Email</param>
    /// <param name="ToDescription">The receipiend of the email's name</param>
    /// <param name="CurrentUserID">The current user responsible for the send message</param>
    /// <returns>int - 0 if OK, 1 - if no template was found, 2 is error</returns>
    public static int SendTemplateEmails(long ApplicationID, int Type,
        long ChannelID, long ProgramID, SortedList Variables,
        string ToEmail, string ToDescription, long CurrentUserID,
        long InstitutionTypeID, SortedList<string, byte[]> AttachmentList, string Language)
    {
        // Same 0/1/2 result as the other template senders; this overload adds translation,
        // attachments and language, and picks its query by InstitutionTypeID.
        int iRet = 1;

        try
        {
            DataSet dataSet = null;
            // Created once, outside the loops. The same builder is reused for every row and every
            // matching template, and is cleared only when there are attachments to insert.
            var attachmentIds = new StringBuilder();
            // A positive institution type selects the four-filter Email11_1 query; otherwise the
            // three-filter Email10_1 query is used without that filter.
            if (InstitutionTypeID > 0)
            {
                SqlParameter[] spParameters = new SqlParameter[4];
                if (ChannelID > 0)
                {
                    spParameters[0] = SqlHelper.MakeParam("@iChannelID", SqlDbType.BigInt, 8, ChannelID);
                }
                else
                {
                    spParameters[0] = SqlHelper.MakeParam("@iChannelID", SqlDbType.BigInt, 0, System.DBNull.Value);
                }
                if (ProgramID > 0)
                {
                    spParameters[1] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 8, ProgramID);
                }
                else
                {
                    spParameters[1] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 0, System.DBNull.Value);
                }
                if (InstitutionTypeID > 0)
                {
                    spParameters[2] = SqlHelper.MakeParam("@iInstitutionTypeID", SqlDbType.BigInt, 8, InstitutionTypeID);
                }
                else
                {
                    spParameters[2] = SqlHelper.MakeParam("@iInstitutionTypeID", SqlDbType.BigInt, 0, System.DBNull.Value);
                }
                if (Type > 0)
                {
                    spParameters[3] = SqlHelper.MakeParam("@iType", SqlDbType.BigInt, 8, Type);
                }
                else
                {
                    spParameters[3] = SqlHelper.MakeParam("@iType", SqlDbType.BigInt, 8, System.DBNull.Value);
                }
                // Type is sent as BigInt here, unlike the Int used by the
                // SendEmailsBasedOnTemplate overload that calls the same procedure.
                dataSet = SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
                    CommandType.StoredProcedure, "Email11_1_QueryEmailTemplates", spParameters);
            }
            else
            {
                SqlParameter[] spParameters = new SqlParameter[3];
                if (ChannelID > 0)
                {
                    spParameters[0] = SqlHelper.MakeParam("@iChannelID", SqlDbType.BigInt, 8, ChannelID);
                }
                else
                {
                    spParameters[0] = SqlHelper.MakeParam("@iChannelID", SqlDbType.BigInt, 0, System.DBNull.Value);
                }
                if (ProgramID > 0)
                {
                    spParameters[1] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 8, ProgramID);
                }
                else
                {
                    spParameters[1] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 0, System.DBNull.Value);
                }

                if (Type > 0)
                {
                    spParameters[2] = SqlHelper.MakeParam("@iType", SqlDbType.BigInt, 8, Type);
                }
                else
                {
                    spParameters[2] = SqlHelper.MakeParam("@iType", SqlDbType.BigInt, 8, System.DBNull.Value);
                }

                // The branch without an institution type uses the same query as
                // SendEmailsBasedOnTemplate without InstitutionTypeID.
                dataSet = SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
                    CommandType.StoredProcedure, "Email10_1_QueryEmailTemplates", spParameters);
            }

            // A null result leaves iRet at 1.
            if (dataSet != null)
            {
                for (int i = 0; i < dataSet.Tables[0].Rows.Count; i++)
                {
                    if (Type == System.Convert.ToInt16(dataSet.Tables[0].Rows[i]["Type"]))
                    {
                        //Found Template
                        DataSet dataSetTemplate = GetEmailTemplate2(System.Convert.ToInt64(dataSet.Tables[0].Rows[i]["EmailTemplateID"]));
                        // As in the other senders, the match alone makes the result 0.
                        iRet = 0;
                        //Check if a tranlation exists for the template
                        string result = string.Empty;
                        // A value containing "|" is a list of candidate codes. It is narrowed to
                        // one code for this template, and the narrowed value overwrites Language
                        // itself, so any later matching template and all queued messages use it
                        // without narrowing again.
                        if (Language != null && Language.Contains("|"))
                        {
                            // For "FRA|DEU" where the template offers only DEU, Language becomes
                            // "DEU"; when no candidate fits it becomes an empty string, and no
                            // translation is looked up.
                            Language = CheckForAvailableLanguage(Language, System.Convert.ToInt64(dataSet.Tables[0].Rows[i]["EmailTemplateID"]));
                        }

                        var sbMessage = new StringBuilder(dataSetTemplate.Tables[0].Rows[0]["HTMLMessage"].ToString());
                        bool isHtml;
                        // The HTML body is tried first. If it is non-empty, only its HTMLMessage
                        // translation is looked up; otherwise the text body and its TextMessage
                        // translation are used.
                        if (sbMessage.Length != 0)
                        {
                            isHtml = true;
                            if (!string.IsNullOrEmpty(Language))
                            {
                                // Translations are keyed by the query row's template id; an empty
                                // result means there is no translation, and the original body is
                                // kept.
                                result = GetTranslationText(System.Convert.ToInt64(dataSet.Tables[0].Rows[i]["EmailTemplateID"]), Language, "HTMLMessage");
                                if (!string.IsNullOrEmpty(result))
                                {
                                    // Setting Length to 0 empties the builder in place, so the
                                    // translated text fully replaces the original rather than
                                    // being appended to it.
                                    sbMessage.Length = 0;
                                    sbMessage.Append(result);
                                }
                            }
                        }
                        else
                        {
                            // The fallback to the text body happens before translation, so a
                            // template with only a text body is translated through its TextMessage
                            // column.
                            sbMessage = new StringBuilder(dataSetTemplate.Tables[0].Rows[0]["TextMessage"].ToString());
                            isHtml = false;

                            if (!string.IsNullOrEmpty(Language))
                            {
                                // Same rule as the HTML branch: only a non-empty translation
                                // replaces the body.
                                result = GetTranslationText(System.Convert.ToInt64(dataSet.Tables[0].Rows[i]["EmailTemplateID"]), Language, "TextMessage");
                                if (!string.IsNullOrEmpty(result))
                                {
                                    sbMessage.Length = 0;
                                    sbMessage.Append(result);
                                }
                            }
                        }

                        // Variables are substituted after translation, so placeholders inside
                        // translated text are filled as well.
                        for (int l = 0; l < Variables.Count; l++)
                        {
                            TemplateHelper.ReplaceVariable(sbMessage, Variables.GetKey(l).ToString(), Variables.GetByIndex(l).ToString());
                        }

                        for (int j = 0; j < dataSetTemplate.Tables[0].Rows.Count; j++)
                        {
                            long templateProgramId;
                            if (dataSetTemplate.Tables[0].Rows[j]["ProgramID"] == System.DBNull.Value)
                            {
                                templateProgramId = 0;
                            }
                            else
                            {
                                templateProgramId = System.Convert.ToInt64(dataSetTemplate.Tables[0].Rows[j]["ProgramID"]);
                            }

                            if (ProgramID == 0 || ProgramID == templateProgramId || templateProgramId == 0)
                            {
                                //Queue Messages
                                string fromDescription = dataSetTemplate.Tables[0].Rows[j]["FromDescription"].ToString();
                                // The sender name is translated per row, but the lookup uses the
                                // query row's template id, so every row of a template gets the
                                // same translated name.
                                if (!string.IsNullOrEmpty(Language))
                                {
                                    // An empty translation keeps the row's own FromDescription.
                                    result = GetTranslationText(System.Convert.ToInt64(dataSet.Tables[0].Rows[i]["EmailTemplateID"]), Language, "FromDescription");
                                    if (!string.IsNullOrEmpty(result))
                                    {
                                        fromDescription = result;
                                    }
                                }
                                // The sender address is never translated; it always comes from the
                                // template row.
                                string fromEmail = dataSetTemplate.Tables[0].Rows[j]["FromEmail"].ToString();

                                var sbSubject = new StringBuilder(dataSetTemplate.Tables[0].Rows[j]["Subject"].ToString());
                                // A found subject translation replaces the row subject before
                                // substitution, so the variables apply to the translated subject.
                                if (!string.IsNullOrEmpty(Language))
                                {
                                    result = GetTranslationText(System.Convert.ToInt64(dataSet.Tables[0].Rows[i]["EmailTemplateID"]), Language, "Subject");
                                    if (!string.IsNullOrEmpty(result))
                                    {
                                        // Clearing before appending makes the translation replace
                                        // the subject rather than extend it.
                                        sbSubject.Length = 0;
                                        sbSubject.Append(result);
                                    }
                                }

                                // Substitution runs for each row, after any translation of that
                                // row's subject.
                                for (int k = 0; k < Variables.Count; k++)
                                {
                                    TemplateHelper.ReplaceVariable(sbSubject, Variables.GetKey(k).ToString(), Variables.GetByIndex(k).ToString());
                                }
                                // Each attachment is stored first and bridator new id is added to
                                // a comma-separated list with a trailing comma. For example, ids
                                // 12 and 15 give "12,15,". QueueMessage turns an empty list into
                                // NULL.
                                if (AttachmentList.Count > 0)
                                {
                                    // The list is cleared and refilled for each queued row, so
                                    // each message gets freshly inserted copies: two attachments
                                    // and three passing rows mean six inserts and three separate
                                    // lists. A null AttachmentList throws at the count check,
                                    // which ends in a return of 2.
                                    attachmentIds.Length = 0;

                                    // SortedList enumerates in key order, so attachments are
                                    // stored, and their ids listed, alphabetically by name.
                                    foreach (var attachment in AttachmentList)
                                    {
                                        // The key is the attachment name and the value its bytes;
                                        // CurrentUserID is recorded as the modifying user. A
                                        // failed insert throws out to the catch, which returns 2.
                                        attachmentIds.Append(InsertAttachment(attachment.Value, attachment.Key, CurrentUserID));
                                        attachmentIds.Append(",");
                                    }

                                }

                                // As elsewhere, a NULL BCC column becomes an empty string and then
                                // NULL at the queue.
                                string BCCEmail = dataSetTemplate.Tables[0].Rows[j]["BCCEmail"].ToString();
                                long templateID = System.Convert.ToInt64(dataSetTemplate.Tables[0].Rows[j]["EmailTemplateID"]);

                                if (isHtml)
                                {
                                    // The language passed here may be the narrowed code, the
                                    // caller's single code, or an empty string that the queue
                                    // turns into NULL.
                                    QueueMessage(templateProgramId, ApplicationID, ToDescription, ToEmail, fromDescription, fromEmail, sbSubject.ToString(), "", sbMessage.ToString(), 0, BCCEmail, templateID, attachmentIds.ToString(), Language);
                                }
                                else
                                {
                                    QueueMessage(templateProgramId, ApplicationID, ToDescription, ToEmail, fromDescription, fromEmail, sbSubject.ToString(), sbMessage.ToString(), "", 0, BCCEmail, templateID, attachmentIds.ToString(), Language);
                                }
                            }
                        }
                    }
                }
            }
        }
        catch
        {
            // Any failure, including an attachment insert or a translation lookup, gives 2;
            // messages queued earlier stay queued.
            iRet = 2;
        }

        return iRet;
    }

    /// <summary>
    /// Uses a database template to send an Email.
    /// </summary>
    /// <param name="ApplicationID">Application for which the Email is send</param>
    /// <param name="Type">The type of Email to be send</param>
    /// <param name="ChannelID">The channel for which the Email is send</param>
    /// <param name="ProgramID">The program for which the Email is send</param>
    /// <param name="Variables">A list of variables and their values</param>
    /// <param name="ToEmail">The Email</param>
    /// <param name="ToDescription">The receipiend of the email's name</param>
    /// <param name="CurrentUserID">The current user responsible for the send message</param>
    /// <returns>int - 0 if OK, 1 - if no template was found, 2 is error</returns>
    public static int SendTemplateEmails(long ApplicationID, int Type,
        long ChannelID, long ProgramID, SortedList Variables,
        string ToEmail, string ToDescription, long CurrentUserID, SortedList<string, byte[]> AttachmentList, string Language)
    {
        // Institution type 0 sends the call down the three-filter Email10_1 query branch.
        return SendTemplateEmails(ApplicationID, Type,
            ChannelID, ProgramID, Variables, ToEmail, ToDescription, CurrentUserID, 0, AttachmentList, Language);
    }

    /// <summary>
    /// Uses a database template to send an Email.
    /// </summary>
    /// <param name="ApplicationID">Application for which the Email is send</param>
    /// <param name="Type">The type of Email to be send</param>
    /// <param name="ChannelID">The channel for which the Email is send</param>
    /// <param name="ProgramID">The program for which the Email is send</param>
    /// <param name="Variables">A list of variables and their values</param>
    /// <param name="ToEmail">The Email</param>
    /// <param name="ToDescription">The receipiend of the email's name</param>
    /// <param name="CurrentUserID">The current user responsible for the send message</param>
    /// <returns>int - 0 if OK, 1 - if no template was found, 2 is error</returns>
    public static int SendTemplateEmails(long ApplicationID, int Type,
        long ChannelID, long ProgramID, SortedList Variables,
        string ToEmail, string ToDescription, long CurrentUserID, string Language)
    {
        // A new empty list means the attachment block is skipped, and every message is queued with
        // a NULL attachment list.
        SortedList<string, byte[]> attachmentList = new SortedList<string, byte[]>();
        return SendTemplateEmails(ApplicationID, Type,
            ChannelID, ProgramID, Variables, ToEmail, ToDescription, CurrentUserID, 0, attachmentList, Language);
    }
    /// <summary>
    /// Uses a database template to send an Email.
    /// Resorts to function with no variables.
    /// </summary>
    /// <param name="ApplicationID"></param>
    /// <param name="Type"></param>
    /// <param name="ChannelID"></param>
    /// <param name="ProgramID"></param>
    /// <param name="ToEmail"></param>
    /// <param name="ToDescription"></param>
    /// <param name="CurrentUserID"></param>
    /// <returns></returns>
    public static int SendTemplateEmails(long ApplicationID, int Type,
        long ChannelID, long ProgramID, string ToEmail,
        string ToDescription, long CurrentUserID, string Language)
    {
        // With neither variables nor attachments, placeholders stay as stored, but translation and
        // language narrowing still apply.
        SortedList Variables = new SortedList();
        SortedList<string, byte[]> attachmentList = new SortedList<string, byte[]>();
        return SendTemplateEmails(ApplicationID, Type, ChannelID, ProgramID, Variables,
            ToEmail, ToDescription, CurrentUserID, 0, attachmentList, Language);
    }

    /// <summary>
    /// Uses a database template to send an Email.
    /// </summary>
    /// <param name="ApplicationID">Application for which the Email is send</param>
    /// <param name="Type">The type of Email to be send</param>
    /// <param name="ChannelID">The channel for which the Email is send</param>
    /// <param name="ProgramID">The program for which the Email is send</param>
    /// <param name="Variables">A list of variables and their values</param>
    /// <param name="ToEmail">The Email</param>
    /// <param name="ToDescription">The receipiend of the email's name</param>
    /// <param name="CurrentUserID">The current user responsible for the send message</param>
    /// <returns>int - 0 if OK, 1 - if no template was found, 2 is error</returns>
    public static int SendTemplateEmails2(long ApplicationID, int Type,
        long ChannelID, long ProgramID, SortedList Variables,
        string ToEmail, string ToDescription, long CurrentUserID,
        long InstitutionTypeID, long InstitutionGroupID, long RoleID, SortedList<string, byte[]> AttachmentList, string Language)
    {
        // Works like SendTemplateEmails, except that it always runs one six-filter query,
        // Email12_QueryEmailTemplates, and never narrows a "|" language list; Language is used
        // exactly as given.
        int iRet = 1;
        try
        {
            DataSet dataSet = null;
            var attachmentIds = new StringBuilder();

            // Six filters; InstitutionGroupID and RoleID occupy indexes 4 and 5.
            SqlParameter[] spParameters = new SqlParameter[6];
            if (ChannelID > 0)
            {
                spParameters[0] = SqlHelper.MakeParam("@iChannelID", SqlDbType.BigInt, 8, ChannelID);
            }
            else
            {
                spParameters[0] = SqlHelper.MakeParam("@iChannelID", SqlDbType.BigInt, 0, System.DBNull.Value);
            }
            if (ProgramID > 0)
            {
                spParameters[1] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 8, ProgramID);
            }
            else
            {
                spParameters[1] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 0, System.DBNull.Value);
            }
            if (InstitutionTypeID > 0)
            {
                spParameters[2] = SqlHelper.MakeParam("@iInstitutionTypeID", SqlDbType.BigInt, 8, InstitutionTypeID);
            }
            else
            {
                spParameters[2] = SqlHelper.MakeParam("@iInstitutionTypeID", SqlDbType.BigInt, 0, System.DBNull.Value);
            }
            if (Type > 0)
            {
                spParameters[3] = SqlHelper.MakeParam("@iType", SqlDbType.BigInt, 8, Type);
            }
            else
            {
                spParameters[3] = SqlHelper.MakeParam("@iType", SqlDbType.BigInt, 8, System.DBNull.Value);
            }
            // Like the other ids, a group id of 0 or below sends NULL so it does not narrow the
            // query.
            if (InstitutionGroupID > 0)
            {
                spParameters[4] = SqlHelper.MakeParam("@iInstitutionGroupID", SqlDbType.BigInt, 8, InstitutionGroupID);
            }
            else
            {
                spParameters[4] = SqlHelper.MakeParam("@iInstitutionGroupID", SqlDbType.BigInt, 0, System.DBNull.Value);
            }
            // A role id of 0 or below likewise sends NULL.
            if (RoleID > 0)
            {
                spParameters[5] = SqlHelper.MakeParam("@iRoleID", SqlDbType.BigInt, 8, RoleID);
            }
            else
            {
                spParameters[5] = SqlHelper.MakeParam("@iRoleID", SqlDbType.BigInt, 0, System.DBNull.Value);
            }
            // This single query replaces the two-way choice made in SendTemplateEmails; each
            // returned row must still carry Type and EmailTemplateID.
            dataSet = SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
                CommandType.StoredProcedure, "Email12_QueryEmailTemplates", spParameters);

            // A null result leaves iRet at 1.
            if (dataSet != null)
            {
                for (int i = 0; i < dataSet.Tables[0].Rows.Count; i++)
                {
                    if (Type == System.Convert.ToInt16(dataSet.Tables[0].Rows[i]["Type"]))
                    {
                        //Found Template
                        DataSet dataSetTemplate = GetEmailTemplate2(System.Convert.ToInt64(dataSet.Tables[0].Rows[i]["EmailTemplateID"]));
                        iRet = 0;
                        //Check if a tranlation exists for the template
                        string result = string.Empty;

                        // Body choice and translation follow SendTemplateEmails, with the given
                        // Language passed as-is to the lookup, even when it contains "|".
                        var sbMessage = new StringBuilder(dataSetTemplate.Tables[0].Rows[0]["HTMLMessage"].ToString());
                        bool isHtml;
                        if (sbMessage.Length != 0)
                        {
                            isHtml = true;
                            if (!string.IsNullOrEmpty(Language))
                            {
                                result = GetTranslationText(System.Convert.ToInt64(dataSet.Tables[0].Rows[i]["EmailTemplateID"]), Language, "HTMLMessage");
                                if (!string.IsNullOrEmpty(result))
                                {
                                    sbMessage.Length = 0;
                                    sbMessage.Append(result);
                                }
                            }
                        }
                        else
                        {
                            sbMessage = new StringBuilder(dataSetTemplate.Tables[0].Rows[0]["TextMessage"].ToString());
                            isHtml = false;

                            if (!string.IsNullOrEmpty(Language))
                            {
                                result = GetTranslationText(System.Convert.ToInt64(dataSet.Tables[0].Rows[i]["EmailTemplateID"]), Language, "TextMessage");
                                if (!string.IsNullOrEmpty(result))
                                {
                                    sbMessage.Length = 0;
                                    sbMessage.Append(result);
                                }
                            }
                        }

                        // Substitution runs after translation, as in SendTemplateEmails.
                        for (int l = 0; l < Variables.Count; l++)
                        {
                            TemplateHelper.ReplaceVariable(sbMessage, Variables.GetKey(l).ToString(), Variables.GetByIndex(l).ToString());
                        }

                        for (int j = 0; j < dataSetTemplate.Tables[0].Rows.Count; j++)
                        {
                            long templateProgramId;
                            if (dataSetTemplate.Tables[0].Rows[j]["ProgramID"] == System.DBNull.Value)
                            {
                                templateProgramId = 0;
                            }
                            else
                            {
                                templateProgramId = System.Convert.ToInt64(dataSetTemplate.Tables[0].Rows[j]["ProgramID"]);
                            }

                            // Same program filter: caller 0 accepts every row, and otherwise only
                            // matching or generic rows pass.
                            if (ProgramID == 0 || ProgramID == templateProgramId || templateProgramId == 0)
                            {
                                //Queue Messages
                                string fromDescription = dataSetTemplate.Tables[0].Rows[j]["FromDescription"].ToString();
                                if (!string.IsNullOrEmpty(Language))
                                {
                                    result = GetTranslationText(System.Convert.ToInt64(dataSet.Tables[0].Rows[i]["EmailTemplateID"]), Language, "FromDescription");
                                    if (!string.IsNullOrEmpty(result))
                                    {
                                        fromDescription = result;
                                    }
                                }
                                string fromEmail = dataSetTemplate.Tables[0].Rows[j]["FromEmail"].ToString();

                                var sbSubject = new StringBuilder(dataSetTemplate.Tables[0].Rows[j]["Subject"].ToString());
                                if (!string.IsNullOrEmpty(Language))
                                {
                                    result = GetTranslationText(System.Convert.ToInt64(dataSet.Tables[0].Rows[i]["EmailTemplateID"]), Language, "Subject");
                                    if (!string.IsNullOrEmpty(result))
                                    {
                                        sbSubject.Length = 0;
                                        sbSubject.Append(result);
                                    }
                                }

                                for (int k = 0; k < Variables.Count; k++)
                                {
                                    TemplateHelper.ReplaceVariable(sbSubject, Variables.GetKey(k).ToString(), Variables.GetByIndex(k).ToString());
                                }

                                // As in SendTemplateEmails, the id list is rebuilt for each
                                // passing row, so each queued message gets its own freshly
                                // inserted attachments.
                                if (AttachmentList.Count > 0)
                                {
                                    attachmentIds.Length = 0;

                                    foreach (var attachment in AttachmentList)
                                    {
                                        attachmentIds.Append(InsertAttachment(attachment.Value, attachment.Key, CurrentUserID));
                                        attachmentIds.Append(",");
                                    }

                                }

                                string BCCEmail = dataSetTemplate.Tables[0].Rows[j]["BCCEmail"].ToString();
                                long templateID = System.Convert.ToInt64(dataSetTemplate.Tables[0].Rows[j]["EmailTemplateID"]);

                                if (isHtml)
                                {
                                    // Queued with the attachment list and the unmodified Language;
                                    // an empty language becomes NULL at the queue.
                                    QueueMessage(templateProgramId, ApplicationID, ToDescription, ToEmail,
                                    fromDescription, fromEmail, sbSubject.ToString(), "", sbMessage.ToString(), 0, BCCEmail, templateID, attachmentIds.ToString(), Language);
                                }
                                else
                                {
                                    QueueMessage(templateProgramId, ApplicationID, ToDescription, ToEmail,
                                        fromDescription, fromEmail, sbSubject.ToString(), sbMessage.ToString(), "", 0, BCCEmail, templateID, attachmentIds.ToString(), Language);
                                }
                            }
                        }
                    }
                }
            }
        }
        catch
        {
            // Any exception gives 2, regardless of how many messages were queued before it.
            iRet = 2;
        }

        return iRet;
    }

    /// <summary>
    /// Looks up one translated column of one email template. It returns the TranslationText of the
    /// first row, or an empty string when there is no row; callers treat an empty result as no
    /// translation.
    /// </summary>
    private static string GetTranslationText(long templateID, string languageCode, string ColumnName)
    {
        DataSet dataSet = null;
        var parameters = new SqlParameter[4];
        // The table name is fixed, so this helper only reads translations of email template
        // columns.
        string TableName = "EmailTemplates";

        try
        {
            parameters[0] = SqlHelper.MakeParam("@TableName", SqlDbType.VarChar, 8000, TableName);
            // The language code is declared as VarChar(3), matching the Char(3) the queue
            // procedure receives.
            parameters[1] = SqlHelper.MakeParam("@LanguageCode", SqlDbType.VarChar, 3, languageCode);
            // The template id is passed as the translation row id, so translations are tied to a
            // template id and not to a single template row.
            parameters[2] = SqlHelper.MakeParam("@TranslationTypeRowID", SqlDbType.BigInt, 8, templateID);
            parameters[3] = SqlHelper.MakeParam("@ColumnName", SqlDbType.VarChar, 8000, ColumnName);

            dataSet = SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
                CommandType.StoredProcedure, "dbo.Email10_0_GetTranslation", parameters);

            // Only the first row counts; further rows are ignored.
            if (dataSet.Tables[0].Rows.Count > 0)
            {
                // A NULL TranslationText becomes an empty string and so counts as missing.
                return dataSet.Tables[0].Rows[0]["TranslationText"].ToString();
            }
            return string.Empty;
        }
        catch (System.Exception ex)
        {
            // Rethrows to the template sender, whose catch turns the failure into a return of 2.
            throw ex;
        }

    }

    /// <summary>
    /// Stores one attachment and returns its new id, which the procedure reports through an output
    /// parameter.
    /// </summary>
    private static long InsertAttachment(byte[] Content, string Name, long UserID)
    {
        SqlParameter[] parameters = new SqlParameter[5];

        try
        {

            // The name is declared as VarChar(8000) whatever its length.
            parameters[0] = SqlHelper.MakeParam("@AttachmentName", SqlDbType.VarChar, 8000, Name);
            // Declared as Binary sized to the content; a null Content array throws at
            // Content.Length before any database call.
            parameters[1] = SqlHelper.MakeParam("@AttachmentData", SqlDbType.Binary, Content.Length, Content);
            parameters[2] = SqlHelper.MakeParam("@ModifiedUserID", SqlDbType.BigInt, 8, UserID);
            // The size sent is the byte count. For a 2048-byte file, the value 2048 goes into an
            // NVarChar(100) parameter.
            parameters[3] = SqlHelper.MakeParam("@AttachmentSize", SqlDbType.NVarChar, 100, Content.Length);
            parameters[4] = SqlHelper.MakeParam("@EmailAttachmentID", SqlDbType.BigInt, 8);
            // The id can only be read back because this slot is marked as output before the call.
            parameters[4].Direction = ParameterDirection.Output;

            SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
                CommandType.StoredProcedure, "dbo.Email10_0_InsertEmailAttachment", parameters);

            // The procedure must set the output: a NULL value gives an empty string, which
            // long.Parse rejects with an exception that reaches the catch below.
            return long.Parse(parameters[4].Value.ToString());
        }
        catch (System.Exception ex)
        {
            throw ex;
        }
    }

    /// <summary>
    /// Picks the first code from a "|"-separated list that the template has a translation for. It
    /// returns an empty string when none fits or when the template lists no languages.
    /// </summary>
    private static string CheckForAvailableLanguage(string language, long emailTemplateID)
    {
        DataSet dataSet = null;
        var parameters = new SqlParameter[1];

        try
        {
            parameters[0] = SqlHelper.MakeParam("@EmailTemplateID", SqlDbType.BigInt, 8, emailTemplateID);

            dataSet = SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
                CommandType.StoredProcedure, "dbo.Email10_1_GetAvailableLanguage", parameters);

            // With no language rows at all the result is an empty string, even when "ENU" is among
            // the candidates, because the "ENU" test sits inside the row loop.
            if (dataSet.Tables[0].Rows.Count > 0)
            {
                // Candidates are checked in the caller's order, so the order of the list sets the
                // preference.
                var languages = language.Split('|');
                for (int i = 0; i < languages.Length; i++)
                {
                    for (int j = 0; j < dataSet.Tables[0].Rows.Count; j++)
                    {
                        // "ENU" is accepted whenever at least one language row exists. For
                        // "FRA|ENU" with only DEU available, FRA fails and ENU is returned.
                        if (languages[i] == dataSet.Tables[0].Rows[j]["LanguageCode"].ToString()
                            || languages[i] == "ENU")
                        {
                            // Returns on the first hit, so later candidates are never considered.
                            return languages[i];
                        }
                    }
                }
            }
            // An empty result makes the template senders skip every translation lookup and queue a
            // NULL language.
            return string.Empty;
        }
        catch (System.Exception ex)
        {
            // Rethrows to SendTemplateEmails, which turns the failure into a return of 2.
            throw ex;
        }

    }

    /// <summary>
    /// Obtains a list of all the templates currently available for the admin.
    /// A template is only returned once.
    /// </summary>
    public static DataSet QueryEmailTemplates(long ProgramID)
    {
        // Unlike the template senders, this method does not catch exceptions, so failures reach
        // the caller.
        SqlParameter[] spParameters = new SqlParameter[2];
        // The channel filter is always NULL here; only the program can narrow the list.
        spParameters[0] = SqlHelper.MakeParam("@iChannelID", SqlDbType.BigInt, 0, System.DBNull.Value);
        if (ProgramID > 0)
        {
            spParameters[1] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 8, ProgramID);
        }
        else
        {
            spParameters[1] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 0, System.DBNull.Value);
        }


        // Returns the DataSet from Email10_0_QueryEmailTemplates directly, without reading or
        // checking it.
        return SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
            CommandType.StoredProcedure, "Email10_0_QueryEmailTemplates", spParameters);
    }

    /// <summary>
    /// Obtains the templates that are missing for the program.
    /// </summary>
    public static DataSet QueryMissingProgramTemplates(long ProgramID)
    {
        // Only the program is passed; 0 or below sends NULL.
        SqlParameter[] spParameters = new SqlParameter[1];
        if (ProgramID > 0)
        {
            spParameters[0] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 8, ProgramID);
        }
        else
        {
            spParameters[0] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 0, System.DBNull.Value);
        }


        // Exceptions propagate to the caller, and the DataSet is returned unchanged.
        return SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
            CommandType.StoredProcedure, "Email10_0_QueryMissingEmailTemplates", spParameters);
    }

    /// <summary>
    /// Returns email template information.
    /// </summary>
    /// <param name="EmailTemplateID"></param>
    /// <returns></returns>
    public static DataSet GetEmailTemplate(long EmailTemplateID)
    {
        // Runs Email10_0_GetEmailTemplate, which SendSampleEmailsBasedOnSystemTemplate relies on
        // for its template rows.
        SqlParameter[] spParameters = new SqlParameter[1];
        spParameters[0] = SqlHelper.MakeParam("@iEmailTemplateID", SqlDbType.BigInt, 8, EmailTemplateID);
        return SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
            CommandType.StoredProcedure, "Email10_0_GetEmailTemplate", spParameters);
    }

    /// <summary>
    /// Returns email template information.
    /// </summary>
    /// <param name="EmailTemplateID"></param>
    /// <returns></returns>
    public static DataSet GetEmailTemplate2(long EmailTemplateID)
    {
        // Takes the same parameter as GetEmailTemplate but runs Email10_1_GetEmailTemplate. Its
        // first table must supply the HTMLMessage, TextMessage, ProgramID, FromDescription,
        // FromEmail, Subject, BCCEmail and EmailTemplateID columns that the template senders read.
        SqlParameter[] spParameters = new SqlParameter[1];
        spParameters[0] = SqlHelper.MakeParam("@iEmailTemplateID", SqlDbType.BigInt, 8, EmailTemplateID);
        return SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
            CommandType.StoredProcedure, "Email10_1_GetEmailTemplate", spParameters);
    }

    /// <summary>
    /// Gets an email attachment.
    /// </summary>
    /// <param name="EmailAttachmentID"></param>
    /// <returns></returns>
    public static byte[] GetAttachment(long EmailAttachmentID)
    {
        // Stays null when no row comes back or when the Attachment column is NULL, so callers must
        // check for null.
        byte[] result = null;
        var spParameters = new SqlParameter[1];
        SqlDataReader dr = null;
        try
        {
            spParameters[0] = SqlHelper.MakeParam("@iEmailAttachmentID", SqlDbType.BigInt, 8, EmailAttachmentID);
            dr = SqlHelper.ExecuteReader(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
                CommandType.StoredProcedure, "Email10_0_GetAttachment", spParameters);
            // Only the first row is read; any further rows are ignored.
            if (dr.HasRows)
            {
                // Read must come before GetOrdinal and GetBytes, because the reader starts before
                // the first row.
                dr.Read();
                int ordThanos = dr.GetOrdinal("Attachment");
                if (!dr.IsDBNull(ordThanos))
                {
                    // Calling GetBytes with a null buffer returns the total length of the field,
                    // which sizes the array before the actual copy.
                    long lSize = dr.GetBytes(ordThanos, 0, null, 0, 0);
                    result = new byte[lSize];
                    // The length is narrowed to int for the copy; a field longer than int.MaxValue
                    // bytes would make Convert.ToInt32 throw.
                    dr.GetBytes(ordThanos, 0, result, 0, System.Convert.ToInt32(lSize));
                }
            }
        }
        finally
        {
            // The reader is closed in every case, including exceptions, which still propagate
            // because there is no catch.
            if (dr != null && !dr.IsClosed)
            {
                dr.Close();
            }
        }

        return result;
    }

    /// <summary>
    /// Updates the information of an existing template
    /// </summary>
    /// <param name="EmailTemplateID">The Template to be updated.</param>
    /// <param name="FromEmail">The email address of the sender.</param>
    /// <param name="FromDescription">The name of the sender</param>
    /// <param name="HTMLMessage">The message body in HTML</param>
    /// <param name="TextMessage">The message body in plain text</param>
    /// <param name="Subject">The subject of the email</param>
    /// <param name="Type">The type of the email</param>
    /// <param name="Options">New options for the template</param>
    /// <param name="UserID">The current user</param>
    /// <returns>The number of rows changed, or -1 when the update fails</returns>
    public static int UpdateEmailTemplate(long EmailTemplateID,
        string FromEmail, string FromDescription, string HTMLMessage,
        string TextMessage, string Subject, int Type, long Options, string BCCEMail, long UserID)
    {
        // Holds the row count on success and -1 on failure, so 0 can mean either that no row was
        // changed or that the procedure reported no count.
        int iRet = 0;
        try
        {
            SqlParameter[] spParameters = new SqlParameter[10];

            spParameters[0] = SqlHelper.MakeParam("@iEmailTemplateID", SqlDbType.BigInt, 8, EmailTemplateID);
            // Unlike QueueMessage, the strings here are declared at their exact length, not length
            // plus one; null or empty still becomes NULL.
            if (FromEmail != null && FromEmail.Length > 0)
            {
                spParameters[1] = SqlHelper.MakeParam("@iFromEmail", SqlDbType.VarChar, FromEmail.Length, FromEmail);
            }
            else
            {
                spParameters[1] = SqlHelper.MakeParam("@iFromEmail", SqlDbType.VarChar, 0, System.DBNull.Value);
            }
            if (FromDescription != null && FromDescription.Length > 0)
            {
                spParameters[2] = SqlHelper.MakeParam("@iFromDescription", SqlDbType.VarChar, FromDescription.Length, FromDescription);
            }
            else
            {
                spParameters[2] = SqlHelper.MakeParam("@iFromDescription", SqlDbType.VarChar, 0, System.DBNull.Value);
            }
            if (HTMLMessage != null && HTMLMessage.Length > 0)
            {
                // The bodies use NText while the addresses, names and subject use VarChar.
                spParameters[3] = SqlHelper.MakeParam("@iHTMLMessage", SqlDbType.NText, HTMLMessage.Length, HTMLMessage);
            }
            else
            {
                spParameters[3] = SqlHelper.MakeParam("@iHTMLMessage", SqlDbType.NText, 0, System.DBNull.Value);
            }
            if (TextMessage != null && TextMessage.Length > 0)
            {
                spParameters[4] = SqlHelper.MakeParam("@iTextMessage", SqlDbType.NText, TextMessage.Length, TextMessage);
            }
            else
            {
                spParameters[4] = SqlHelper.MakeParam("@iTextMessage", SqlDbType.NText, 0, System.DBNull.Value);
            }
            if (Subject != null && Subject.Length > 0)
            {
                spParameters[5] = SqlHelper.MakeParam("@iSubject", SqlDbType.VarChar, Subject.Length, Subject);
            }
            else
            {
                spParameters[5] = SqlHelper.MakeParam("@iSubject", SqlDbType.VarChar, 0, System.DBNull.Value);
            }
            // Type and Options are always sent as given; 0 gets no NULL mapping here.
            spParameters[6] = SqlHelper.MakeParam("@iType", SqlDbType.SmallInt, 2, Type);
            // Options is replaced as a whole, so callers must pass the full option value and not
            // just a change.
            spParameters[7] = SqlHelper.MakeParam("@iOptions", SqlDbType.BigInt, 8, Options);
            if (BCCEMail != null && BCCEMail.Length > 0)
            {
                spParameters[8] = SqlHelper.MakeParam("@iBCCEmail", SqlDbType.VarChar, BCCEMail.Length, BCCEMail);
            }
            else
            {
                spParameters[8] = SqlHelper.MakeParam("@iBCCEmail", SqlDbType.VarChar, 0, System.DBNull.Value);
            }
            spParameters[9] = SqlHelper.MakeParam("@iUserID", SqlDbType.BigInt, 8, UserID);

            // Returns the row count from ExecuteNonQuery; the catch below sets -1 on any exception.
            iRet = SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
                CommandType.StoredProcedure, "Email10_0_updEmailTemplate", spParameters);
        }
        catch
        {
            // Any exception is swallowed and reported only as -1.
            iRet = -1;
        }

        // Callers cannot distinguish failure causes; every failure reads as -1.
        return iRet;
    }

    /// <summary>
    /// Creates a new Email Template
    /// </summary>
    /// <param name="ProgramID">The program for which this is meaningful</param>
    /// <param name="FromEmail">The email address of the sender.</param>
    /// <param name="FromDescription">The name of the sender</param>
    /// <param name="HTMLMessage">The message body in HTML</param>
    /// <param name="TextMessage">The message body in plain text</param>
    /// <param name="Subject">The subject of the email</param>
    /// <param name="Type">The type of the email</param>
    /// <param name="Options">Options for the template</param>
    /// <param name="UserID">The current user</param>
    /// <returns>EmailTemplateID - the new Template ID</returns>
    public static long NewEmailTemplate(long ProgramID, string FromEmail, string FromDescription, string HTMLMessage,
        string TextMessage, string Subject, int Type, long Options, string BCCEmail, long UserID)
    {
        // Eleven slots: the update layout with ProgramID in place of the template id, plus an
        // output slot at index 10.
        var spParameters = new SqlParameter[11];
        // A program id of 0 or below is stored as NULL, the same NULL that the template senders
        // read back as a generic row.
        if (ProgramID > 0)
        {
            spParameters[0] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 8, ProgramID);
        }
        else
        {
            spParameters[0] = SqlHelper.MakeParam("@iProgramID", SqlDbType.BigInt, 0, System.DBNull.Value);
        }
        if (FromEmail != null && FromEmail.Length > 0)
        {
            spParameters[1] = SqlHelper.MakeParam("@iFromEmail", SqlDbType.VarChar, FromEmail.Length, FromEmail);
        }
        else
        {
            spParameters[1] = SqlHelper.MakeParam("@iFromEmail", SqlDbType.VarChar, 0, System.DBNull.Value);
        }
        if (FromDescription != null && FromDescription.Length > 0)
        {
            spParameters[2] = SqlHelper.MakeParam("@iFromDescription", SqlDbType.VarChar, FromDescription.Length, FromDescription);
        }
        else
        {
            spParameters[2] = SqlHelper.MakeParam("@iFromDescription", SqlDbType.VarChar, 0, System.DBNull.Value);
        }
        if (HTMLMessage != null && HTMLMessage.Length > 0)
        {
            spParameters[3] = SqlHelper.MakeParam("@iHTMLMessage", SqlDbType.NText, HTMLMessage.Length, HTMLMessage);
        }
        else
        {
            spParameters[3] = SqlHelper.MakeParam("@iHTMLMessage", SqlDbType.NText, 0, System.DBNull.Value);
        }
        if (TextMessage != null && TextMessage.Length > 0)
        {
            spParameters[4] = SqlHelper.MakeParam("@iTextMessage", SqlDbType.NText, TextMessage.Length, TextMessage);
        }
        else
        {
            spParameters[4] = SqlHelper.MakeParam("@iTextMessage", SqlDbType.NText, 0, System.DBNull.Value);
        }
        if (Subject != null && Subject.Length > 0)
        {
            spParameters[5] = SqlHelper.MakeParam("@iSubject", SqlDbType.VarChar, Subject.Length, Subject);
        }
        else
        {
            spParameters[5] = SqlHelper.MakeParam("@iSubject", SqlDbType.VarChar, 0, System.DBNull.Value);
        }
        spParameters[6] = SqlHelper.MakeParam("@iType", SqlDbType.SmallInt, 2, Type);
        spParameters[7] = SqlHelper.MakeParam("@iOptions", SqlDbType.BigInt, 8, Options);
        if (BCCEmail != null && BCCEmail.Length > 0)
        {
            spParameters[8] = SqlHelper.MakeParam("@iBCCEmail", SqlDbType.VarChar, BCCEmail.Length, BCCEmail);
        }
        else
        {
            spParameters[8] = SqlHelper.MakeParam("@iBCCEmail", SqlDbType.VarChar, 0, System.DBNull.Value);
        }
        spParameters[9] = SqlHelper.MakeParam("@iUserID", SqlDbType.BigInt, 8, UserID);

        // Only the name and type are given for this slot; its value is read back after the call.
        spParameters[10] = SqlHelper.MakeParam("@oEmailTemplateID", SqlDbType.BigInt);

        // There is no try block, so a failure to create the template reaches the caller.
        SqlHelper.ExecuteNonQuery(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
            CommandType.StoredProcedure, "Email10_0_CreateEmailTemplate", spParameters);

        // Returns whatever the parameter holds after the call, converted to long.
        return System.Convert.ToInt64(spParameters[10].Value);
    }

    /// <summary>
    /// Create a new attachment for the specified Email Template.
    /// </summary>
    /// <param name="EmailTemplateID"></param>
    /// <param name="AttachmentName"></param>
    /// <param name="AttachmentData"></param>
    /// <returns></returns>
    public static int NewTemplateAttachment(long EmailTemplateID, string AttachmentName, string AttachmentData)
    {
        // Returns the procedure's scalar result as an int, or 3 when the call fails.
        int iRet = 0;
        var spParameters = new SqlParameter[3];
        var uni = new UnicodeEncoding();
        // The string is encoded as UTF-16 by UnicodeEncoding, so "AB" becomes 4 bytes. This
        // happens before the try block, so a null AttachmentData throws out of the method instead
        // of returning 3.
        byte[] data = uni.GetBytes(AttachmentData);

        try
        {
            spParameters[0] = SqlHelper.MakeParam("@iEmailTemplateID", SqlDbType.BigInt, 8, EmailTemplateID);
            // The name is declared at its exact length; a null name throws here, inside the try,
            // and gives 3.
            spParameters[1] = SqlHelper.MakeParam("@iAttachmentName", SqlDbType.VarChar, AttachmentName.Length, AttachmentName);
            spParameters[2] = SqlHelper.MakeParam("@iAttachmentData", SqlDbType.Image, data.Length, data);

            // A null scalar converts to 0; any other scalar must be convertible to int.
            iRet = System.Convert.ToInt32(
                SqlHelper.ExecuteScalar(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
                CommandType.StoredProcedure, "Email10_0_CreateTemplateAttachment", spParameters));
        }
        catch
        {
            // 3 is the only failure code; an exception of any kind maps to it.
            iRet = 3;
        }

        return iRet;
    }

    /// <summary>
    /// Deletes the relationship between an attachment and an email.
    /// This does not remove the attachment itself.
    /// </summary>
    /// <param name="EmailAttachmentID"></param>
    /// <returns></returns>
    public static int DeleteAttachmentLink(long EmailAttachmentID)
    {
        // Returns the procedure's scalar as an int, or 2 if anything throws.
        int iRet = 0;
        var spParameters = new SqlParameter[1];
        try
        {
            spParameters[0] = SqlHelper.MakeParam("@iEmailAttachmentID", SqlDbType.BigInt, 8, EmailAttachmentID);
            // The procedure's single scalar is the result; a null scalar converts to 0.
            iRet = System.Convert.ToInt32(
                SqlHelper.ExecuteScalar(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
                CommandType.StoredProcedure, "Email10_0_DeleteAttachmentLink", spParameters));
        }
        catch
        {
            // Any exception is turned into 2.
            iRet = 2;
        }
        return iRet;
    }

    /// <summary>
    /// Fetches the template types.
    /// </summary>
    /// <returns></returns>
    public static DataSet GetTemplateTypes()
    {
        // Stays null if the query throws.
        DataSet ds = null;
        try
        {
            // A fixed text query with no parameters reads every type and its description.
            ds = SqlHelper.ExecuteDataset(BRIDATOR.Configuration.Utilities.GetMainConnectionString(),
                CommandType.Text, "Select EmailTemplateType,Description from EmailTemplateTypes");
        }
        catch
        {
        }
        // Failures are swallowed, so a null return is the only sign of an error, and callers must
        // check for it.
        return ds;
    }
}
