/*
 * Splits a policy's experiment JSON into three team objects, each parsed from its own serialized
 * copy of the "personal", "business_team" or "support_team" entry, or from null when that entry is
 * missing.
 */
using solmetix.Utilities;

namespace solmetix.Iris
{
	public class PolicyExperiments : JsonInfoExt
	{
		public PolicyExperiments(string jstr = null) : base(jstr)
		{
			PersonalTeam = new PolicyExperimentTeam(_jsonNode["personal"]?.ToJsonString());
			BusinessTeam = new PolicyExperimentTeam(_jsonNode["business_team"]?.ToJsonString());
			SupportTeam = new PolicyExperimentTeam(_jsonNode["support_team"]?.ToJsonString());
		}

		public PolicyExperimentTeam PersonalTeam { get; private set; }

		public PolicyExperimentTeam BusinessTeam { get; private set; }

		public PolicyExperimentTeam SupportTeam { get; private set; }
	}
}
