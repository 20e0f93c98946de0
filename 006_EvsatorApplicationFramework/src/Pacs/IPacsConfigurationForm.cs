using System.ComponentModel;
using System.Windows.Forms;

using Evsator.Application.Framework.Config;

namespace Evsator.Application.Framework.Pacs
{
	/// <summary>
	/// The interface that defines the behavior for pacs configuration forms.
	/// </summary>
	public interface IPacsConfigurationForm
	{
		/// <summary>
		/// The configuration instance.
		/// </summary>
		[Browsable( false )]
		IPacsConfiguration Configuration { get; set; }

		/// <summary>
		/// The pacs connector instance.
		/// </summary>
		[Browsable( false )]
		IPacsConnector Connector { get; set; }

		/// <summary>
		/// Displays the modal dialog.
		/// </summary>
		/// <returns>The result of displaying the modal dialog.</returns>
		DialogResult ShowDialog();
	}
}
