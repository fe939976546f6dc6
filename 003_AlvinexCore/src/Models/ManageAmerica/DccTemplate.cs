/*
 * A template's id and name, with who created it and when.
 */
namespace Alvinex.Core.Models.ManageAmerica;

public class DccTemplate
{
    public int TemplateId { get; set; }

    public string TemplateName { get; set; } = string.Empty;

    public string CreatedBy { get; set; } = string.Empty;

    public DateTime CreatedDate { get; set; }
}
