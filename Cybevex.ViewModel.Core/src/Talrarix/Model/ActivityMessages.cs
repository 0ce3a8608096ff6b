namespace Talrarix.Model {
	
	
	/// <summary>
	/// The source from which an action was requested.
	/// </summary>
	public enum ActionRequestSource {
		/// <summary>
		/// Values are explicit, so renumbering changes every integer conversion of members.
		/// </summary>
		DefaultHomePage = 0,
		Project = 1,
	}
	
	/// <summary>
	/// Denotes the method of upload being performed.
	/// </summary>
	public enum UploadActionType {
		Add = 0,
		Edit = 1,
		Delete = 2,
	}
}
