<%@ Control Language="C#" AutoEventWireup="true" Inherits="DotNetNuke.Professional.Commerce.view_account" %>
<div class="apAccount">
<% if (Request.QueryString["msg"] == "1") { %><p class="apError">Please check your entries.</p><% } %>
<% if (!Request.IsAuthenticated) { %>
<fieldset class="apLogin"><legend>Returning customer</legend>
<label>User name <input type="text" name="aplogin_Username" /></label>
<label>Password <input type="password" name="aplogin_Password" /></label>
<input type="submit" name="aplogin" value="Log in" />
</fieldset>
<fieldset class="apRegister"><legend>New customer</legend>
<label>User name <input type="text" name="apreg_Username" /></label>
<label>Password <input type="password" name="apreg_Password" /></label>
<label>E-mail <input type="text" name="apreg_Email" /></label>
<label>First name <input type="text" name="apreg_FirstName" /></label>
<label>Last name <input type="text" name="apreg_LastName" /></label>
<label>Name <input type="text" name="apreg_Name" /></label>
<label>Street <input type="text" name="apreg_Street" /></label>
<label>City <input type="text" name="apreg_City" /></label>
<label>Region <input type="text" name="apreg_Region" /></label>
<label>PostalCode <input type="text" name="apreg_PostalCode" /></label>
<label>Country <input type="text" name="apreg_Country" /></label>
<% } else { %>
<fieldset class="apRegister"><legend>Billing address</legend>
<label>Name <input type="text" name="apreg_Name" /></label>
<label>Street <input type="text" name="apreg_Street" /></label>
<label>City <input type="text" name="apreg_City" /></label>
<label>Region <input type="text" name="apreg_Region" /></label>
<label>PostalCode <input type="text" name="apreg_PostalCode" /></label>
<label>Country <input type="text" name="apreg_Country" /></label>
<% } %>
</fieldset>
<fieldset class="apShip"><legend>Shipping address</legend>
<label>Name <input type="text" name="apship_Name" /></label>
<label>Street <input type="text" name="apship_Street" /></label>
<label>City <input type="text" name="apship_City" /></label>
<label>Region <input type="text" name="apship_Region" /></label>
<label>PostalCode <input type="text" name="apship_PostalCode" /></label>
<label>Country <input type="text" name="apship_Country" /></label>
</fieldset>
<input type="submit" name="apreg" value="Continue" />
</div>
