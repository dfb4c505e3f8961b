using System;
using System.Windows.Forms;

namespace TorroTix.Example
{
    /// <summary>
    /// Hosts the treeview on the left and the details list it raises on the right; the servers
    /// named on the command line (default "localhost") are added on start; one that cannot be reached
    /// is reported and the others are still added.
    /// </summary>
    public static class Program
    {
        [STAThread]
        public static void Main(string[] args)
        {
            Application.EnableVisualStyles();
            Form form = new Form { Text = "TorroTix", Width = 900, Height = 600 };
            SplitContainer split = new SplitContainer { Dock = DockStyle.Fill };
            treeview tree = new treeview { Dock = DockStyle.Fill };
            split.Panel1.Controls.Add(tree);
            form.Controls.Add(split);
            split.SplitterDistance = 300;
            tree.tvserveradded += name => form.Text = "TorroTix - " + name;
            tree.tvs += (sender, details) =>
            {
                split.Panel2.Controls.Clear();
                details.winlist.Dock = DockStyle.Fill;
                details.winlist.View = View.Details;
                split.Panel2.Controls.Add(details.winlist);
            };
            foreach (string name in args.Length > 0 ? args : new[] { "localhost" })
            {
                try
                {
                    tree.Addserver(name, "Analysis Service");
                }
                catch (Exception error)
                {
                    MessageBox.Show(error.Message + ": " + error.InnerException?.Message, "TorroTix");
                }
            }
            Application.Run(form);
        }
    }
}
