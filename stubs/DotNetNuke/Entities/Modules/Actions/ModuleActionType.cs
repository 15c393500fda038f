// Stand-in for the platform's ModuleActionType: the names of the standard module actions.
namespace DotNetNuke.Entities.Modules.Actions
{
    public partial class ModuleActionType
    {
        public const string AddContent = "AddContent.Action";
        public const string EditContent = "EditContent.Action";
        public const string ContentOptions = "ContentOptions.Action";
        public const string SyndicateModule = "SyndicateModule.Action";
        public const string ImportModule = "ImportModule.Action";
        public const string ExportModule = "ExportModule.Action";
        public const string HelpText = "ModuleHelp.Action";
        public const string ModuleSettings = "ModuleSettings.Action";
        public const string DeleteModule = "DeleteModule.Action";
        public const string PrintModule = "PrintModule.Action";
    }
}
