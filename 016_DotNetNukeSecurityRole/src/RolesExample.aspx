<%@ Page Language="C#" %>
<%@ Import Namespace="System.Web.Security" %>
<script runat="server">
    // Example of the host's part for the role provider (DNNSQLRoleProvider): one call of ASP.NET's Roles API a
    // request, then the state of the role store for that request's application, as plain text.
    // ?app=NAME sets this request's application; action=create|delete|add|remove with role=NAME, users=a,b,
    // onlyEmpty=true (delete), pattern=%x% (FindUsersInRole).
    void Page_Load(object sender, EventArgs e)
    {
        Response.ContentType = "text/plain";
        if (!string.IsNullOrEmpty(Request["app"])) Roles.ApplicationName = Request["app"];
        string role = Request["role"];
        string[] users = (Request["users"] ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
        try
        {
            switch (Request["action"])
            {
                case "create": Roles.CreateRole(role); break;
                case "delete": Response.Write("deleted=" + Roles.DeleteRole(role, Request["onlyEmpty"] == "true") + "\n"); break;
                case "add": Roles.AddUsersToRole(users, role); break;
                case "remove": Roles.RemoveUsersFromRole(users, role); break;
            }
        }
        catch (Exception ex)
        {
            Response.Write("error=" + ex.Message + "\n");
        }
        Response.Write("application=" + Roles.ApplicationName + "\n");
        Response.Write("roles=" + string.Join(",", Roles.GetAllRoles()) + "\n");
        if (!string.IsNullOrEmpty(role))
        {
            Response.Write("exists=" + Roles.RoleExists(role) + "\n");
            if (Roles.RoleExists(role))
            {
                Response.Write("usersInRole=" + string.Join(",", Roles.GetUsersInRole(role)) + "\n");
                if (!string.IsNullOrEmpty(Request["pattern"])) Response.Write("found=" + string.Join(",", Roles.FindUsersInRole(role, Request["pattern"])) + "\n");
            }
        }
        foreach (string user in users)
        {
            Response.Write("rolesFor " + user + "=" + string.Join(",", Roles.GetRolesForUser(user)) + "\n");
            if (Roles.RoleExists(role)) Response.Write("isInRole " + user + "=" + Roles.IsUserInRole(user, role) + "\n");
        }
    }
</script>
