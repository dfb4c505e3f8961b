/*
 * Plain data holder that pairs a list view and image list with a key and an image key.
 */
using System;
using System.Windows.Forms;

namespace TorroTix
{
	public class Treeview_Properties
	{
		// Class References
		public ListView winlist = null;
		public String key = String.Empty;
		/// <summary>
		/// Stays "Folder.ico" unless a caller assigns another key.
		/// </summary>
		public String imagekey = "Folder.ico";
		public ImageList winimagelist = null;
		
		public Treeview_Properties()
		{
			
		}
	}
}
