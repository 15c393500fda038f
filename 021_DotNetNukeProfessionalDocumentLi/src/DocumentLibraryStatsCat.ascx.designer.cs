namespace DotNetNuke.Professional.DocumentLibrary
{

    public partial class DocumentLibraryStatsCat
    {
        protected System.Web.UI.WebControls.DropDownList cboJumpToPage;
        protected System.Web.UI.WebControls.DropDownList cboJumpToPageTop;
        protected System.Web.UI.WebControls.DropDownList cboPageSize;
        protected System.Web.UI.WebControls.HyperLink cmdBack;
        protected System.Web.UI.WebControls.ImageButton cmdEdit;
        protected System.Web.UI.HtmlControls.HtmlAnchor cmdUser;
        protected System.Web.UI.WebControls.LinkButton cmdViewStatistics;
        protected System.Web.UI.WebControls.DataGrid dgDocument;
        protected System.Web.UI.HtmlControls.HtmlGenericControl divDocumentLibrary;
        protected System.Web.UI.WebControls.ImageButton imgFirst;
        protected System.Web.UI.WebControls.ImageButton imgFirstTop;
        protected System.Web.UI.WebControls.ImageButton imgLast;
        protected System.Web.UI.WebControls.ImageButton imgLastTop;
        protected System.Web.UI.WebControls.ImageButton imgNext;
        protected System.Web.UI.WebControls.ImageButton imgNextTop;
        protected System.Web.UI.WebControls.ImageButton imgPrevious;
        protected System.Web.UI.WebControls.ImageButton imgPreviousTop;
        protected System.Web.UI.HtmlControls.HtmlImage imgUser;
        protected System.Web.UI.WebControls.Label lblCategory;
        protected System.Web.UI.WebControls.Label lblCategoryViews;
        protected System.Web.UI.WebControls.Label lblDateEnd;
        protected System.Web.UI.WebControls.Label lblDateStart;
        protected System.Web.UI.WebControls.Label lblDetCategoryHierarchy;
        protected System.Web.UI.WebControls.Label lblDetCategoryHierarchyValue;
        protected System.Web.UI.WebControls.Label lblDetCategoryViews;
        protected System.Web.UI.WebControls.Label lblDetDocumentDownloads;
        protected System.Web.UI.WebControls.Label lblDetDocumentName;
        protected System.Web.UI.WebControls.Label lblDetTabName;
        protected System.Web.UI.WebControls.Label lblDetTabNameValue;
        protected System.Web.UI.WebControls.Label lblDocument;
        protected System.Web.UI.WebControls.Label lblFilterOptions;
        protected System.Web.UI.WebControls.Label lblMessage;
        protected System.Web.UI.WebControls.Label lblPageCount;
        protected System.Web.UI.WebControls.Label lblPageSize;
        protected System.Web.UI.WebControls.Label lblRecordCount;
        protected System.Web.UI.WebControls.Label lblTotalRecords;
        protected System.Web.UI.WebControls.Label lblUser;
        protected System.Web.UI.WebControls.HyperLink lnkDownload;
        protected System.Web.UI.WebControls.Repeater repDetDocumentDownloads;
        protected System.Web.UI.HtmlControls.HtmlTable tbDetails;
        protected System.Web.UI.HtmlControls.HtmlTable tbNav1;
        protected System.Web.UI.HtmlControls.HtmlTable tbNav2;
        protected System.Web.UI.WebControls.TextBox txtUser;
        protected System.Web.UI.WebControls.CompareValidator valDateEndCompare;
        protected System.Web.UI.WebControls.CompareValidator valDateEndDataType;
        protected System.Web.UI.WebControls.CompareValidator valDateStartCompare;
        protected System.Web.UI.WebControls.CompareValidator valDateStartDataType;
        protected System.Web.UI.WebControls.CustomValidator valUser;
        protected DotNetNuke.Web.UI.WebControls.DorvatorDatePicker datepickerStartDate;
        protected DotNetNuke.Web.UI.WebControls.DorvatorDatePicker datepickerEndDate;
    }
}
