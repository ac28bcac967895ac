using System;
using solmetix.Cloud;

namespace solmetix.ViewModel
{
    /// <summary>
    /// Holds one invitation template as edited locally; Id stays 0 for the built-in default that
    /// was never stored on the backend.
    /// </summary>
    public class SosInviteTemplate
    {
        public string Name { get; set; } = string.Empty;
        public string Subject { get; set; } = string.Empty;
        public string Body { get; set; } = string.Empty;
        public DateTime UpdatedAt { get; set; } = DateTime.Now;
        /// <summary>
        /// The background colour of the invitation, and whether the template is a customized one
        /// (not the built-in default); neither is sent to the backend.
        /// </summary>
        public string BgColor { get; set; } = string.Empty;
        public bool IsCustom { get; set; }

        public SosInviteTemplate()
        {
        }

        /// <summary>
        /// Maps a backend result; a null input leaves every field at its default, and a missing ID
        /// or UpdatedAt falls back to 0 or the current time.
        /// </summary>
        public SosInviteTemplate(ApiResultInvitationTemplate tmp)
        {
            if (tmp == null)
                return;
            Id = tmp.ID ?? 0;
            Name = tmp.Name;
            Subject = tmp.Subject;
            Body = tmp.Text;
            UpdatedAt = tmp.UpdatedAt ?? DateTime.Now;
        }

        public int Id { get; set; }

        /// <summary>
        /// Copies only the editable text fields; Id and UpdatedAt are kept, so the copy stays bound
        /// to its own backend record.
        /// </summary>
        public void CopyFrom(SosInviteTemplate template)
        {
            Name = template.Name;
            Subject = template.Subject;
            Body = template.Body;
        }
    }
}
