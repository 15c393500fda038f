// Client script of the document library's main view: detail panes, tree selection and callback results.
var g_oDetailPanes = g_oDetailPanes || new Array();
var g_sIFrameId = '';

function displayDetailPanes(iPane) {
    for (var i = 0; i < g_oDetailPanes.length; i++) {
        if (!g_oDetailPanes[i]) continue;
        var oPane = document.getElementById(g_oDetailPanes[i]);
        if (oPane) oPane.style.display = (i == (iPane == -1 ? 0 : iPane)) ? 'block' : 'none';
    }
}

function showErrorStatus(sMessage) {
    var oStatus = document.getElementById('dlStatus');
    if (oStatus) oStatus.innerHTML = sMessage;
}

function processRequest(sMessage) {
    showErrorStatus(sMessage);
}

function processCallback(result) {
    if (result && result.error) showErrorStatus(result.error);
}

function selectTreeNode(sNodeId) {
    var aNode = sNodeId.split('|');
    showErrorStatus('');
    displayDetailPanes(0);
    Anthem_InvokeControlMethod(g_sGridDocumentClientId, 'BindData', [parseInt(aNode[1], 10), aNode[0] == 'FOL'], processCallback);
}

function editCategory(iCategoryId, iParentId, sAction) {
    showErrorStatus('');
    displayDetailPanes(1);
    Anthem_InvokeControlMethod(g_sEditCategoryClientId, 'BindData', [iCategoryId, iParentId, sAction], processCallback);
}

function reloadTree() {
    window.location.href = window.location.href.split('#')[0];
}

function updateTreeNodeAfterInsertCallback() { reloadTree(); }
function updateTreeNodeAfterEditCallback() { reloadTree(); }
function updateTreeNodeAfterDeleteCallback() { reloadTree(); }
function setUpDorvatorEditDocument() { }
function setUpDorvatorEditCategory() { }

function resizeIFrame(iWidth) {
    var oFrame = document.getElementById(g_sIFrameId);
    if (oFrame && oFrame.contentWindow && oFrame.contentWindow.document.body) oFrame.style.height = (oFrame.contentWindow.document.body.scrollHeight + 20) + 'px';
}

function fileUploaderExecuted(iDocumentId, sIsFolderModerated) {
    displayDetailPanes(3);
    Anthem_InvokeControlMethod(g_sEditDocumentClientId, 'BindData', [iDocumentId, sIsFolderModerated == 'true' ? 'EUM' : 'EU'], processCallback);
}

function fileUploaderExecutedUnzip(sDocumentIds) {
    Anthem_InvokeControlMethod(g_sEditDocumentClientId, 'SendTrackMails', [sDocumentIds], reloadTree);
}

function viewCheck() { return true; }
function addCheck() { return true; }
function editCheck() { return true; }
function deleteCheck() { return true; }
function changeSecurityCheck() { return true; }
