using System;

using System.Collections.Generic;

using DotNetNuke;

using System.Reflection;

using System.Collections;

using System.Data;
using System.Text;
using System.Web;

using DotNetNuke.Entities.Modules;
using DotNetNuke.Entities.Modules.Actions;
using DotNetNuke.Services.Exceptions;
using DotNetNuke.Services.Localization;
using System.IO;
using System.Web.UI;
using System.Web.UI.HtmlControls;

namespace DotNetNuke.Professional.Commerce
{
	public class View : CartBase, IActionable
	{
        protected System.Web.UI.WebControls.PlaceHolder plhContent;

		
				#region " Page_Init "
		
				protected override void OnInit(System.EventArgs e)
				{
						//This call is required by the Web Form Designer.
						InitializeComponent();
						
						base.OnInit(e);
				}

				private void InitializeComponent() 
				{    
						this.Load += new System.EventHandler(Page_Load);
				}
				#endregion
				
				/// <summary>
				/// Pull in the proper module Control based on URL params.
				/// </summary>
				/// <param name="sender"></param>
				/// <param name="e"></param>
				/// <remarks></remarks>
				private void Page_Load(object sender, System.EventArgs e)
				{
					try
					{
                        Page.ClientScript.RegisterClientScriptInclude(Page.GetType(), "dorvator_comm.scripts", Page.ResolveUrl("~/DesktopModules/DrameTra/Commerce/scripts/scripts.ashx") + "?PortalId=" + PortalId + "&ModuleId=" + ModuleId);
						
						// process any action params
						ProcessActionParams();

                        // Dynamically add module CSS file from selected theme
                        Control ctlCSS = Page.FindControl("CSS");
                        HtmlGenericControl cssLink = new HtmlGenericControl("link");
                        cssLink.Attributes["rel"] = "stylesheet";
                        cssLink.Attributes["type"] = "text/css";
                        string currentTheme = Settings.Theme;
                        cssLink.Attributes["href"] = Page.ResolveUrl("~/DesktopModules/DrameTra/Commerce/themes/" + currentTheme + "/module.css");
                        if (ctlCSS != null)
                        {
                            // dynamically add CSS
                            int Count = 0;
                            Count = ctlCSS.Controls.Count;
                            ctlCSS.Controls.AddAt(Count, cssLink);
                        }

						// Are we using the module before it has been configured ?
						string AP = string.Empty;
                        CommerceModuleBase ctlModule;
						if (! Settings.IsInstalled)
						{
							AP = "~/DesktopModules/DrameTra/Commerce/views/_default.ascx";
                            ctlModule = (CommerceModuleBase) LoadControl(AP);
                            ctlModule.ID = "ctlConfig";
							ctlModule.ModuleConfiguration = ModuleConfiguration;
							// Add the panel to the placeholder
							plhContent.Controls.Clear();
							plhContent.Controls.Add(ctlModule);
							return;
						}
					
						AP = "product_list"; // default view
						// use preselected ProductMode
						ModuleController objModules = new ModuleController();
                        Hashtable ModuleSettings = objModules.GetModuleSettings(ModuleId);
						if (ModuleSettings.ContainsKey("ProductMode"))
						{
							if (String.IsNullOrEmpty(ModuleSettings["ProductMode"].ToString()) == false)
							{
								AP = (ModuleSettings["ProductMode"].ToString());
							}
						}

						if (AP != "myorders" & AP != "mini_cart")
						{
							// use alternate method
							if (Request.Params["apv"] != null)
							{
								AP = Request.Params["apv"];
							}
						}
										
						// default to orderitems if cart
						if (AP == "cart")
						{
							AP = "orderitems";
						}							

						// Redirect to a secure connection when valid
						if ((AP == "payment_select" | AP == "account") & Settings.SSL & ! Request.IsSecureConnection)
						{							
							string redirectPath = Request.ServerVariables["SERVER_NAME"];
							redirectPath = "https://" + redirectPath + Request.RawUrl.ToString();
							Response.Redirect(redirectPath, false);
						}
							
						// redirect back to a non-secure connection when finished
						if (AP == "finished" & Request.IsSecureConnection)
						{	
							string redirectPath = Request.ServerVariables["SERVER_NAME"];
							redirectPath = "http://" + redirectPath + Request.RawUrl.ToString();
							Response.Redirect(redirectPath, false);
						}
						
						// Default the path by Theme
                        string ViewName = AP;
                        if (ViewName != Path.GetFileName(ViewName))
                        {
                            // view names refer to files directly inside the views folders
                            return;
                        }
                        bool boDefaultExists = true;
						if (File.Exists(Server.MapPath("~/DesktopModules/DrameTra/Commerce/themes/" + Settings.Theme + "/templates/view_" + AP + ".ascx")))
						{
							AP = "~/DesktopModules/DrameTra/Commerce/themes/" + Settings.Theme + "/templates/view_" + AP + ".ascx";
							boDefaultExists = false;
						}
						else
						{
							AP = "~/DesktopModules/DrameTra/Commerce/views/view_" + AP + ".ascx";
						}
						
						// Load the selected View control
                        CommerceModuleBase ctlView = new CommerceModuleBase(); // default to CommerceModule to be safe
						if (File.Exists(Server.MapPath(AP)))
						{
							try
							{
								ctlView = (CommerceModuleBase) LoadControl(AP); //.skin

							}
							catch (Exception exc) //Module failed to load
							{
								if (boDefaultExists == false)
								{
									// if custom template failes to load, then fallback to default still show store
									try
									{
										AP = "~/DesktopModules/DrameTra/Commerce/views/view_" + ViewName + ".ascx";
										ctlView = (CommerceModuleBase) LoadControl(AP); //.skin
									}
									catch (Exception fallbackExc)
									{
										//Display the error
										Exceptions.ProcessModuleLoadException(this, fallbackExc);
									}
								}
								else
								{
									//Display the error
									Exceptions.ProcessModuleLoadException(this, exc);
								}
							}
							
							// apply contextual information
							ctlView.ID = "ctl" + ViewName;
							ctlView.ModuleConfiguration = ModuleConfiguration;
							// Add the panel to the placeholder
							plhContent.Controls.Clear();
							plhContent.Controls.Add(ctlView);
						}
					}
					catch (Exception exc) //Module failed to load
					{
						Exceptions.ProcessModuleLoadException(this, exc);
					}
				}

				/// <summary>
			    /// Build the DORVATOR Module Actions menu items
			    /// </summary>
			    /// <value></value>
			    /// <returns></returns>
			    /// <remarks></remarks>
				public ModuleActionCollection ModuleActions
				{
				    get
				    {
                        ModuleActionCollection Actions = new ModuleActionCollection();
						Actions.Add(GetNextActionID(), Utilities.Localization.GetSharedResource("ControlPanel"), ModuleActionType.AddContent, "", "", EditUrl(), false, DotNetNuke.Security.SecurityAccessLevel.Edit, true, false);
						return Actions;
				    }
				}
				
				/// <summary>
				/// Process any params passed into the module
				/// </summary>
				/// <remarks></remarks>
				private void ProcessActionParams()
				{
		                    
		            // Check params for actions
		            // ----------------------------------------------------------------------
					// ----------------------------------------------------------------------
					try
					{
						if (Request.Params["action"] != null)
						{
							// Process action request
							switch (Request.Params["action"].ToUpper())
							{	
								case "PAYMENT": // Cybersource Hosted Order Page, or Techcrunch
									break;
									// Handled on the post_back
								case "ADDITEM":


									// add the requested item to the cart
									ProcessAddItem();

									break;
							}
						}
						else
						{
							// check for Long URLs
							if (Request.Params["prodadd"] != null)
							{
								ProcessAddItem();									
							}
						}
					}
					catch (Exception exc)
					{
						if (!(exc is System.Threading.ThreadAbortException))
						{
							Services.Exceptions.Exceptions.LogException(exc);
						}
					}
				}

				/// <summary>
				/// Add a product to the cart
				/// </summary>
				/// <remarks></remarks>
				private void ProcessAddItem()
				{
					if (Request.Params["prodadd"] != null)
					{
                        string ProductSKU = HttpUtility.UrlDecode(Request.Params["prodadd"], Encoding.Default);

						// // Get the product by the encoded SKU
						ProductController oC = new ProductController();
						
						string EncSKU = HttpUtility.UrlEncode(ProductSKU, Encoding.Default);
                        
						// Get the product object
						ProductInfo oProduct = oC.Product_Get(PortalId, ModuleId, EncSKU);
						if (oProduct == null & !String.IsNullOrEmpty(Settings.PDSSource))
						{
							// try to get it from the source library
							oProduct = oC.Product_GetFromSource(PortalId, ModuleId, ProductSKU);
						}
						if (oProduct != null)
						{							
								
							// Determine Quantity
							int Quantity = 1;
							int ParsedQuantity;
							if ((Request.Params["apqty"] != null) && int.TryParse(Request.Params["apqty"].ToString(), out ParsedQuantity))
							{    
								Quantity = ParsedQuantity;                                
							}
							
							// Determine Discount Code
							string DiscCode = String.Empty;
							if (Request.Params["apdisc"] != null)
							{
								DiscCode = Request.Params["apdisc"];
							}

							// Bypass the discount code being checked if we already have one, even
							// if it's not valid - the Cart might show an error for this
							if (String.IsNullOrEmpty(DiscCode))
							{
							
								// Look for Discounts that are auto-applied
								DiscountController objD = new DiscountController();
								
								foreach (DiscountInfo oD in objD.DiscountsForProduct(PortalId, oProduct.ProductId))
								{
                                    
									// if code isn't required, use it
									if (oD.DiscountCodeRequired == false & oD.Active == true)
									{
                                        DiscCode = oD.DiscountCode;
                                        
										// check if we have more conditions
										bool hasReqRole = false;
										bool validUserRole = false;
										 //Get the users defined qualifying openedit roles
                                        IDataReader dReqRoles = Data.DataProvider.Instance().Discount_ListReqRoles(oD.DiscountId);
                                        try
                                        {
                                            while (dReqRoles.Read())
                                            {
                                                hasReqRole = true;
                                                if (UserId > 0)
                                                {
                                                    if (UserInfo.IsInRole(dReqRoles["RoleName"].ToString()) == true)
                                                    {
                                                        validUserRole = true;
                                                    }
                                                }
                                            }
                                            dReqRoles.Close();
                                        }
                                        finally
                                        {
                                            if (dReqRoles != null)
                                            {
                                                dReqRoles.Dispose();
                                            }
                                        }

                                        bool hasPrevPurchase = false;
                                        bool validPurchase = false;
                                        //Get the users defined purchases
                                        IDataReader dReqProducts = Data.DataProvider.Instance().Discount_ListReqProducts(oD.DiscountId);
                                        try
                                        {
                                            while (dReqProducts.Read())
                                            {
                                                hasPrevPurchase = true;

                                                if (UserId > 0)
                                                {
                                                    // check dates
                                                    DateTime QualifyBegin = DateTime.Parse(dReqProducts["QualifyStartDate"].ToString());
                                                    DateTime QualifyEnd = DateTime.Parse(dReqProducts["QualifyEndDate"].ToString());

                                                    // get orders for this user, this product
                                                    IDataReader orders = Data.DataProvider.Instance().OrderDetails_ListByProductIdForUser(PortalId, oProduct.ProductId, UserId);
                                                    try
                                                    {
                                                        while (orders.Read())
                                                        {
                                                            DateTime datePaid = DateTime.Parse(orders["DatePaid"].ToString());
                                                            if (datePaid > QualifyBegin && datePaid < QualifyEnd)
                                                            {
                                                                validPurchase = true;
                                                            }
                                                        }

                                                        orders.Close();
                                                    }
                                                    finally
                                                    {
                                                        if (orders != null)
                                                        {
                                                            orders.Dispose();
                                                        }
                                                    }
                                                }
                                            }

                                            dReqProducts.Close();
                                        }
                                        finally
                                        {
                                            if (dReqProducts != null)
                                            {
                                                dReqProducts.Dispose();
                                            }
                                        }

                                        // Discount validation
                                        if (hasReqRole)
										{
											if (validUserRole)
											{
												// allow this discount to be applied
                                                DiscCode = oD.DiscountCode; 
                                            }
                                            else
                                            {
                                                DiscCode = string.Empty;
                                            }
                                        }

                                        if (hasPrevPurchase)
										{
											if (validPurchase)
											{
                                                // allow this discount to be applied
                                                DiscCode = oD.DiscountCode; 
                                            }
                                            else
                                            {
                                                DiscCode = string.Empty;  
                                            }
                                        }

										if (hasReqRole && hasPrevPurchase)
										{
											if (validPurchase && validUserRole)
											{
                                                // allow this discount to be applied
                                                DiscCode = oD.DiscountCode; 
                                            } 
                                            else 
                                            {
                                                DiscCode = string.Empty;  
                                            }
                                        }

                                        if (!String.IsNullOrEmpty(DiscCode))
                                        {
                                            break;
                                        }
									}
								}
							}
							
							// Add it to the cart
							CartKey = CartController.AddToCart(CartKey, ShopperId, PortalId, ModuleId, CurrentUser.UserId, Quantity, oProduct.ProductId, DiscCode, ProductSKU);

                            // Check if product has properties
                            PropertiesController oPC = new PropertiesController();
                            List<PropertiesInfo> Properties = oPC.ListProperties(PortalId, 0, oProduct.ProductId.ToString(), false);
                            if (Properties.Count > 0)
                            {
                                // user must choose product options, show view
                                string[] viewAction = new string[] { "apv=properties", "p=" + oProduct.ProductId.ToString() };
                                this.Response.Redirect(NavigateUrl(TabId, "", viewAction), true);
                                return; 
                            }


							// If apstep was passed in go there, otherwise go to the
							// cart
							if (Request.Params["apstep"] == null)
							{
                                // go to cart
                                string[] goCart = new string[] { "apv=cart" };
								this.Response.Redirect(NavigateUrl(TabId, "", goCart), true);
							}
							else
							{
                                // go to step
                                string[] goStep = new string[] { "apstep=" + Request.Params["apstep"] };
                            	this.Response.Redirect(NavigateUrl(TabId, "", goStep), true);
							}
						}
					}
				}
			}


}
