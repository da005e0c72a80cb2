/*
 * Lets the user pick workspaces from the session user's My Matters. ShowModal reads the categories
 * and their children over REST with the session's token before the form appears, and lists only
 * items whose wstype is workspace. It copies the selection into SelectedLocations once the dialog
 * closes. WObject wraps one JSON object so the list can show its name and callers can read any
 * value by key.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;
using System.Web.Script.Serialization;
using System.Windows.Forms;
using weldaVo.Work.Tools.WPickerData;

namespace weldaVo.Work.Tools.Host
{
    /// <summary>
    /// A small dialog that lists the session user's My Matters workspaces to pick from.
    /// </summary>
    public class WLocationPicker2
    {
        private readonly IWHostSession2 session;

        public WLocationPicker2(IWHostSession2 session)
        {
            this.session = session;
        }

        public List<WObject> SelectedLocations { get; } = new List<WObject>();

        public DialogResult ShowModal()
        {
            var list = new ListBox { Dock = DockStyle.Fill, SelectionMode = SelectionMode.MultiExtended, DisplayMember = "Name" };
            // This path is relative to the session's CustomerRestEndPoint, which Connect sets.
            // With library L1 and user 7 it is /libraries/L1/users/7/my-matters.
            string myMatters = "/libraries/" + session.PreferredLibrary + "/users/" + session.UserId + "/my-matters";
            // One request lists the categories, then one more request runs per category. Because
            // Children is lazy, the categories response stays open while each category's children
            // are read.
            foreach (var category in Children(myMatters + "/children"))
                foreach (var item in Children(myMatters + "/categories/" + category.ID + "/children"))
                    if (Convert.ToString(item.GetValueByName("wstype")) == "workspace") list.Items.Add(item);
            using (var form = new Form { Text = "Select locations", Width = 400, Height = 300 })
            {
                var ok = new Button { Text = "OK", DialogResult = DialogResult.OK, Dock = DockStyle.Bottom };
                form.Controls.Add(list);
                form.Controls.Add(ok);
                form.AcceptButton = ok;
                DialogResult result = form.ShowDialog();
                // SelectedLocations is filled whatever result the dialog returned. Items are added
                // rather than replaced, so a second call keeps the picks of the first.
                foreach (WObject item in list.SelectedItems) SelectedLocations.Add(item);
                return result;
            }
        }

        private IEnumerable<WObject> Children(string path)
        {
            var request = (HttpWebRequest)WebRequest.Create(session.CustomerRestEndPoint + path);
            request.Headers["X-Auth-Token"] = session.AuthToken;
            using (var reader = new StreamReader(request.GetResponse().GetResponseStream(), Encoding.UTF8))
            {
                var answer = new JavaScriptSerializer().Deserialize<Dictionary<string, object>>(reader.ReadToEnd());
                // Every element of data must be a JSON object, or this cast fails.
                foreach (Dictionary<string, object> item in (System.Collections.IEnumerable)answer["data"])
                    yield return new WObject(item);
            }
        }
    }
}

namespace weldaVo.Work.Tools.WPickerData
{
    /// <summary>
    /// One object chosen in a picker, with its profile values by name.
    /// </summary>
    public class WObject
    {
        private readonly Dictionary<string, object> values;

        public WObject(Dictionary<string, object> values)
        {
            this.values = values;
        }

        public string ID { get { return Convert.ToString(GetValueByName("id")); } }

        public string Name { get { return Convert.ToString(GetValueByName("name")); } }

        public object GetValueByName(string name)
        {
            object value;
            // A missing key gives null, which ID and Name turn into an empty string through
            // Convert.ToString.
            return values.TryGetValue(name, out value) ? value : null;
        }
    }
}
