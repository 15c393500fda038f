/*
 * Provides an admin screen for the server list, the caching provider and the contents of the
 * ASP.NET cache. On first load it binds the server DataList, the provider drop-down and the cache
 * figures; later requests rely on view state and on the event handlers. Edit, cancel, update and
 * delete commands on the list change the edit index or the stored servers, then rebind through
 * BindServers. A second path lists prefixed cache entries on demand, shows the selected entry's
 * serialized value and size, and can expire it. The server and alias lookups are loaded lazily
 * once per request and reused by the handlers.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Text;
using System.Web;
using System.Web.UI;
using System.Web.UI.HtmlControls;
using System.Web.UI.WebControls;
using System.Xml;

using DotNetNuke.Common;
using DotNetNuke.Common.Utilities;
using DotNetNuke.Entities.Controllers;
using DotNetNuke.Entities.Host;
using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Portals;
using DotNetNuke.Entities.Users;
using DotNetNuke.Framework;
using DotNetNuke.Framework.Providers;
using DotNetNuke.Services.Cache;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.FileSystem;
using DotNetNuke.Services.Localization;
using DotNetNuke.UI.Skins.Controls;

namespace DotNetNuke.Professional.WebServerManager
{
    /// <summary>
    /// EditServers is used to manage the web servers and the caching settings
    /// </summary>
    /// <remarks>
    /// </remarks>
    public class EditServers : Entities.Modules.LicensedModuleBase
    {
        #region Controls

        protected UserControl lblCachingProvider;
        protected DropDownList CachingProviders;
        protected UserControl plWebFarm;
        protected CheckBox chkWebFarm;
        protected UserControl plUseIISAppName;
        protected CheckBox chkUseIISAppName;
        protected LinkButton SaveProvider;
        protected DataList lstServers;
        protected UserControl plServer;
        protected Label lblServer;
        protected UserControl plLimit;
        protected Label lblLimit;
        protected UserControl plPrivateBytes;
        protected Label lblPrivateBytes;
        protected UserControl plCount;
        protected Label lblCount;
        protected HtmlGenericControl rowItems;
        protected UserControl plItems;
        protected DropDownList cboItems;
        protected HtmlGenericControl rowKey;
        protected UserControl plKey;
        protected Label lblKey;
        protected HtmlGenericControl rowValue;
        protected UserControl plValue;
        protected Label lblValue;
        protected HtmlGenericControl rowSize;
        protected UserControl plSize;
        protected Label lblSize;
        protected LinkButton cmdLoad;
        protected HtmlGenericControl rowExpire;
        protected LinkButton cmdExpire;

        #endregion
        #region Private Members

        private PortalAliasCollection _AllAliases;
        private IDictionary<int, ServerInfo> _Servers;

        #endregion
        #region Protected Properties

        /// <summary>
        /// Built on first access in a request from ServerController.GetServers and keyed by
        /// ServerID, so a repeated ServerID would make Add throw.
        /// </summary>
        protected IDictionary<int, ServerInfo> Servers
        {
            get
            {
                if (_Servers == null)
                {
                    _Servers = new Dictionary<int, ServerInfo>();
                    foreach (ServerInfo s in ServerController.GetServers())
                    {
                        _Servers.Add(s.ServerID, s);
                    }
                }
                return _Servers;
            }
        }

        /// <summary>
        /// Fetched once per request; OnServersItemDataBound reads it for every alias entry it adds.
        /// </summary>
        protected PortalAliasCollection AllAliases
        {
            get
            {
                if (_AllAliases == null)
                {
                    PortalAliasController apc = new PortalAliasController();
                    _AllAliases = apc.GetPortalAliases();
                }
                return _AllAliases;
            }
        }

        #endregion
        #region Private Methods

        private void BindServers()
        {
            // Rebinding uses Servers as it stands, so handlers that changed a ServerInfo in place
            // show the new values without a reload.
            lstServers.DataSource = Servers.Values;
            lstServers.DataBind();

            chkWebFarm.Checked = CachingProvider.Instance().IsWebFarm();

            chkUseIISAppName.Checked = ServerController.UseAppName;
        }

        private void BindCachingProviders()
        {
            ProviderConfiguration pc = ProviderConfiguration.GetProviderConfiguration("caching");
            CachingProviders.DataSource = pc.Providers;
            CachingProviders.DataTextField = "key";
            CachingProviders.DataBind();
            
            // If the configured default is not among the provider keys, nothing is marked and the
            // list keeps its default first selection.
            ListItem li = CachingProviders.Items.FindByText(pc.DefaultProvider);
            if (li != null)
            {
                li.Selected = true;
            }
        }

        private void BindCache()
        {
            lblServer.Text = Globals.ServerName;
            lblLimit.Text = Cache.EffectivePercentagePhysicalMemoryLimit + "%";
            // The byte limit is shown in decimal megabytes, e.g. 1,500,000,000 bytes / 1,000,000 =
            // 1500 MB; Math.Round rounds half to even.
            lblPrivateBytes.Text = Math.Round(Cache.EffectivePrivateBytesLimit / 1000000.0d) + " MB";
            lblCount.Text = Cache.Count.ToString();
        }

        private void LoadItems()
        {
            // Detail rows stay hidden until OnItemsIndexChanged sees a non-empty selection.
            rowKey.Visible = false;
            rowValue.Visible = false;
            rowSize.Visible = false;
            rowExpire.Visible = false;

            SortedList sLst = new SortedList();
            IDictionaryEnumerator CacheEnum = Cache.GetEnumerator();
            while (CacheEnum.MoveNext())
            {
                // Only entries with the DORVATOR_ prefix are listed. The text shows the key without the
                // prefix, and the value keeps the full cache key for lookups.
                if (CacheEnum.Key.ToString().StartsWith("DORVATOR_"))
                {
                    sLst.Add(CacheEnum.Key.ToString().Substring("DORVATOR_".Length), CacheEnum.Key.ToString());
                }
            }

            // The blank entry sorts first and lets the user clear the selection; a cache key equal
            // to the bare prefix would also map to the empty text, and this Add would then throw
            // on the duplicate key.
            sLst.Add(String.Empty, String.Empty);
            cboItems.Items.Clear();
            // Binding a SortedList enumerates DictionaryEntry items, so "Key" is the shortened
            // text and "Value" is the full cache key.
            cboItems.DataTextField = "Key";
            cboItems.DataValueField = "Value";
            cboItems.DataSource = sLst;
            cboItems.DataBind();

            rowItems.Visible = true;
        }

        #endregion
        #region Event Handlers

        protected override void OnInit(EventArgs e)
        {
            base.OnInit(e);

            //request DORVATOR javascript plugins
            jQuery.RequestDorvatorPluginsRegistration();

            // Handlers are attached during init so they exist before postback events are raised
            // later in the page cycle.
            SaveProvider.Click += OnSaveProviderClick;
            cmdLoad.Click += OnLoadClick;
            cboItems.SelectedIndexChanged += OnItemsIndexChanged;
            cmdExpire.Click += OnExpireClick;
        }


        protected override void OnLoad(EventArgs e)
        {
            base.OnLoad(e);
            try
            {
                // Controls are filled only on the first request; on postbacks the handlers rebind
                // what they change, and a rebind here would undo the user's choices.
                if (!Page.IsPostBack)
                {
                    BindServers();
					BindCachingProviders();
                    BindCache();
                }
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        protected void OnServersItemDataBound(object source, DataListItemEventArgs e)
        {
            try
            {
                // Only the row in edit mode has the alias drop-down to fill.
                if (e.Item.ItemType == ListItemType.EditItem)
                {
                    DropDownList aliases = (DropDownList)e.Item.FindControl("lstAliases");
                    if (aliases != null)
                    {
                        aliases.ClearSelection();
                        // Aliases are added only when the list is empty, so a list already filled
                        // keeps its entries instead of gaining duplicates.
                        if ((aliases.Items == null || aliases.Items.Count == 0))
                        {
                            foreach (string key in AllAliases.Keys)
                            {
                                aliases.Items.Add(new ListItem(AllAliases[key].HTTPAlias));
                            }
                        }

                        string url = (string)DataBinder.Eval(e.Item.DataItem, "Url");
						if (url.ToLower().StartsWith("http://"))
						{
							url = url.Substring(7);
						}
                        // Assigning SelectedValue for text not in the list would throw, so the
                        // match is checked first.
                        if (aliases.Items.FindByText(url) != null)
                        {
                            aliases.SelectedValue = url;
                        }
                    }
                }
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        protected void OnServersEditCommand(object source, DataListCommandEventArgs e)
        {
            try
            {
                // Setting the edit index and rebinding renders that row with its edit template,
                // which fires OnServersItemDataBound for the alias list.
                lstServers.EditItemIndex = e.Item.ItemIndex;

                BindServers();
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        protected void OnServersCancelCommand(object source, DataListCommandEventArgs e)
        {
            try
            {
                lstServers.EditItemIndex = -1;

                BindServers();
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }
        }

        protected void OnServersUpdateCommand(object source, DataListCommandEventArgs e)
        {
            try
            {
                // The row's data key is the ServerID; a non-numeric key makes Int32.Parse throw,
                // and the catch below reports it.
                String serverId = lstServers.DataKeys[e.Item.ItemIndex].ToString();

                CheckBox chkEnabled = (CheckBox)e.Item.FindControl("chkEnabled");
                DropDownList aliases = (DropDownList)e.Item.FindControl("lstAliases");

                // A ServerID no longer in the lazily loaded list raises KeyNotFoundException,
                // which is handled by the same catch.
                ServerInfo att = Servers[Int32.Parse(serverId)];
                att.Enabled = chkEnabled.Checked;
                att.Url = aliases.SelectedValue;

                ServerController.UpdateServer(att);

                // Leaving edit mode before rebinding shows the saved row in its normal template.
                lstServers.EditItemIndex = -1;

                BindServers();
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }

        }

        protected void OnServersDeleteCommand(object source, DataListCommandEventArgs e)
        {
            try
            {
                String serverId = lstServers.DataKeys[e.Item.ItemIndex].ToString();

                // Servers has not been read yet in this request, so BindServers loads a fresh list
                // that no longer includes the deleted server.
                ServerController.DeleteServer(Int32.Parse(serverId));

                BindServers();
            }
            catch (Exception exc)
            {
                Exceptions.ProcessModuleLoadException(this, exc);
            }

        }

		protected void OnSaveProviderClick(object sender, EventArgs e)
		{
			try
			{
				// A missing or blank selection skips the config write but still rebinds the server
				// list.
				if (CachingProviders.SelectedItem != null && !String.IsNullOrEmpty(CachingProviders.SelectedItem.Text))
				{
					XmlDocument xmlDoc = Config.Load();
					// The chosen provider key becomes the defaultProvider attribute of the caching
					// section in the loaded configuration document.
					XmlNode cachingNode = xmlDoc.SelectSingleNode("configuration/dotnetnuke/caching");
					XmlUtils.UpdateAttribute(cachingNode, "defaultProvider", CachingProviders.SelectedItem.Text);

					Config.Save(xmlDoc);
				}
				BindServers();
			}
			catch (Exception exc)
			{
				Exceptions.ProcessModuleLoadException(this, exc);
			}
		}

        protected void OnLoadClick(object sender, EventArgs e)
        {
            // The load button is hidden once the list is shown; the list can be refreshed later
            // through OnExpireClick.
            cmdLoad.Visible = false;
            LoadItems();
        }

        protected void OnItemsIndexChanged(object sender, EventArgs e)
        {
            // The blank entry has an empty value, so choosing it hides every detail row and skips
            // the lookups.
            bool ValueVisible = !String.IsNullOrEmpty(cboItems.SelectedValue);
            rowValue.Visible = ValueVisible;
            rowKey.Visible = ValueVisible;
            rowSize.Visible = ValueVisible;
            rowExpire.Visible = ValueVisible;

            if (ValueVisible)
            {
                // The label shows the full cache key, prefix included, taken from the item value.
                lblKey.Text = cboItems.SelectedItem.Value;
                try
                {
                    StringBuilder sb = new StringBuilder();
                    // XML serialization fails for types CBO cannot handle; the bare catch replaces
                    // the value with a localized message instead of ending the request.
                    CBO.SerializeObject(Cache[cboItems.SelectedValue], XmlWriter.Create(sb, XmlUtils.GetXmlWriterSettings(ConformanceLevel.Document)));
                    // Encoding keeps the serialized XML visible as text rather than letting the
                    // page treat it as markup.
                    lblValue.Text = HttpUtility.HtmlEncode(sb.ToString());
                }
                catch
                {
                    lblValue.Text = LocalizeString("CannotSerialize");
                }
                try
                {
                    using (MemoryStream stream = new MemoryStream())
                    {
                        // The size is the length of the binary-serialized form, not the memory the
                        // object uses; types that cannot be serialized fall to the "?" below.
                        System.Runtime.Serialization.Formatters.Binary.BinaryFormatter formatter = new System.Runtime.Serialization.Formatters.Binary.BinaryFormatter();
                        formatter.Serialize(stream, Cache[cboItems.SelectedValue]);
                        lblSize.Text = stream.Length + LocalizeString("Bytes");
                    }
                }
                catch
                {
                    lblSize.Text = "?";
                }
            }
        }

        protected void OnExpireClick(object sender, EventArgs e)
        {
            // The item text, which is the key without the prefix, is what gets passed to
            // DataCache.RemoveCache; LoadItems then rebuilds the list from the current cache and
            // hides the detail rows.
            DataCache.RemoveCache(cboItems.SelectedItem.Text);
            LoadItems();
        }

        #endregion
    }//end of class
}//end of namespace
