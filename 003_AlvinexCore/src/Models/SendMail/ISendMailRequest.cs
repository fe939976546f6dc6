/*
 * Carries a mail send request as settable properties: the requesting domain and user email, then
 * each print and mailing option as an int paired with its text form. It also holds enclosure and
 * confirmation-of-mailing flags and an EstimateResponse.
 */
using Alvinex.Core.Models.MailFuze;
using Alvinex.Core.Services.Common;
using Microsoft.AspNetCore.Http;

namespace Alvinex.Core.Models.SendMail;
public interface ISendMailRequest
{
    string RequestDomain { get; set; }
    string RequestUserEmail { get; set; }
    int DocumentClass { get; set; }
    string DocumentClassText { get; set; }
    int Layout { get; set; }
    string LayoutText { get; set; }
    int ProductionTime { get; set; }
    string ProductionTimeText { get; set; }
    int Envelope { get; set; }
    string EnvelopeText { get; set; }
    int Color { get; set; }
    string ColorText { get; set; }
    int PaperType { get; set; }
    string PaperTypeText { get; set; }
    int PrintOption { get; set; }
    string PrintOptionText { get; set; }
    int MailClass { get; set; }
    string MailClassText { get; set; }
    /// <summary>
    /// The payment type is held only as a name, with no numeric partner like the options above.
    /// </summary>
    string PaymentTypeName { get; set; }
    bool IncludeEnclosure { get; set; }
    int Enclosure { get; set; }
    string EnclosureText { get; set; }
    bool IncludeConfirmationOfMailing { get; set; }
    EstimateResponse Estimate { get; set; }
}
