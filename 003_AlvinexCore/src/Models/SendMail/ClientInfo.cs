namespace Alvinex.Core.Models.SendMail;

/// <summary>
/// A client's name and mailing address, used as the return address of its mail.
/// </summary>
public class ClientInfo
{
    public int ClientID { get; set; }
    public string CompanyName { get; set; } = string.Empty;
    public string Street1 { get; set; } = string.Empty;
    public string Street2 { get; set; } = string.Empty;
    public string City { get; set; } = string.Empty;
    public string StateCode { get; set; } = string.Empty;
    public string PostalCode { get; set; } = string.Empty;
}
