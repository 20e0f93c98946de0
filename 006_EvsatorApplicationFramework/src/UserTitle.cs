namespace Evsator.Application.Framework
{
    /// <summary>  Title information about a user. 
    /// </summary>
	public class UserTitle: IUserTitle
	{
		/// <summary>
		/// This stays null until Title is set; no constructor initialises it.
		/// </summary>
		protected string _title;

		
		/// <summary>  Get or set the title. 
		/// </summary>
		public string Title
		{
			get
			{
				return _title;
			}
			set
			{
				_title = value;
			}
		}
	}
}
