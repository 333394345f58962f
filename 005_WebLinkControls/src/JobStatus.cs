using System;

namespace WebLinkControls
{
	#region JobStatus object

	/// <summary>
	/// JobStatus object that gets serialized in JSON to the client
	/// </summary>
	[Serializable]
	public class JobStatus
	{
		public bool finished;
		public string errorMessage;
		public string token;
		public int completion;
		public bool needAuditReason;
		public bool needWatermarkSelection;
	}
	#endregion
}
