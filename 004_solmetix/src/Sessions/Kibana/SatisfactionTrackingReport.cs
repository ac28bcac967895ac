/*
 * Collects up to MAX_QUESTIONS answered survey questions plus a session duration and an optional
 * tag, and packs them into one key=value line. The constructor pre-fills the list with empty
 * Questionnaire slots. AddQuestionnaire fills the first slot whose No is still default, and
 * PackReport writes slots in order until it meets the first such empty one.
 */
using System;
using System.Collections.Generic;
using System.Web;

namespace solmetix.Sessions.Kibana
{
    public class SatisfactionTrackingReport : IKibanaReport
    {
        public const int MAX_QUESTIONS = 5;
        public string Tag { get; set; } = string.Empty;

        public SatisfactionTrackingReport()
        {
            Questionnaires = new List<Questionnaire>();
            for (int i = 0; i < SatisfactionTrackingReport.MAX_QUESTIONS; i++)
            {
                Questionnaires.Add(new Questionnaire());
            }
        }

        public class Questionnaire
        {
            public QuestionNo No { get; set; }
            public QuestionType Type { get; set; } = QuestionType.String;
            public string Answer { get; set; } = string.Empty;
        }

        public int SessionDuration { get; set; }

        public List<Questionnaire> Questionnaires { get; set; }

        public string PackReport(bool dbg = false)
        {
            string report = $"t={(int)KIBANA_REPORT_TYPE.SATISFACTION_TRACKING_REPORT},sd={SessionDuration}";

            for (int idx = 0; idx < MAX_QUESTIONS; idx++)
            {
                // Stops at the first unfilled slot, so entries after a gap are never written; keys
                // are numbered from 1, e.g. the second answer becomes q2, t2 and a2.
                if (Questionnaires[idx].No == default)
                {
                    break;
                }

                report += $",q{idx + 1}={(int)Questionnaires[idx].No},t{idx + 1}={(int)Questionnaires[idx].Type},a{idx + 1}={(dbg ? Questionnaires[idx].Answer : HttpUtility.UrlEncode(Questionnaires[idx].Answer))}";
            }

            // The tag pair is added only when Tag is non-empty, and it always comes after every
            // question.
            if (!string.IsNullOrEmpty(Tag))
            {
                report += $",tag={(dbg ? Tag : HttpUtility.UrlEncode(Tag))}";
            }

            return report;
        }

        public int AddQuestionnaire(QuestionNo qno, QuestionType qtype, string answer)
        {
            // Returns the zero-based slot used, or -1 when all five slots are taken; the same qno
            // may be added more than once, and a qno equal to default is written but still counts
            // as free.
            int index = -1;
            int selectedIndex = -1;
            foreach (var i in Questionnaires)
            {
                index++;
                if (i.No == default)
                {
                    i.No = qno;
                    i.Type = qtype;
                    i.Answer = answer;
                    selectedIndex = index;
                    break;
                }
            }
            return selectedIndex;
        }
    }
}
