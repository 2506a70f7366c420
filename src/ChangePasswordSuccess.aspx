<%@ Page Title="Change Password" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="LessonAPI.ChangePasswordSuccess" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>Change Password</h2>
    <p>Your password has been changed successfully.</p>
</asp:Content>
