/*
 * Holds the user and organization fields that MixpanelService deserializes from saved settings
 * JSON to tag analytics events.
 */
namespace Lorbetra.Data.Models
{
    public class UserData
    {
        public string? UserId { get; set; }
        public string? UserEmail { get; set; }
        public string? OrganizationId { get; set; }
        public string? OrganizationName { get; set; }
        public string? MixPanelToken { get; set; }
        public string? AuthToken { get; set; }
    }
}
