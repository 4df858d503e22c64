<%@ Control Language="vb" AutoEventWireup="false" CodeBehind="CFileUpload.ascx.vb" Inherits="GARTANO.FileUpload" %>
<div class="MFFileUploadControl">
	<asp:Label ID="m_lblMessage" runat="server" CssClass="MFText" />
	<asp:Panel ID="m_panelReplaceableFiles" runat="server" />
	<asp:Panel ID="m_panelUploadedNewFiles" runat="server" />
	<asp:Panel ID="m_panelFileUpload" runat="server" />
	<asp:Panel ID="m_panelButtons" runat="server" CssClass="MFFileUploadButtons">
		<asp:Panel ID="m_panelAddFile" runat="server" CssClass="MFFileUploadAddFile">
			<asp:Button ID="m_btnAddFile" runat="server" CssClass="MFBtn" />
		</asp:Panel>
		<asp:Panel ID="m_panelApplyButtons" runat="server" CssClass="MFFileUploadApplyButtons">
			<asp:Button ID="m_btnOK" runat="server" CssClass="MFBtn" />
			<asp:Button ID="m_btnCancel" runat="server" CssClass="MFBtn" />
		</asp:Panel>
	</asp:Panel>
	<asp:LinkButton ID="link_button" runat="server" Visible="false" />
</div>
