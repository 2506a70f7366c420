<%@ Page Title="About" MasterPageFile="~/Site.Master" AutoEventWireup="false" Inherits="LessonAPI.About" %>
<asp:Content ContentPlaceHolderID="MainContent" runat="server">
    <h2>About</h2>
    <p>LessonAPI serves cameras, hotlines, priorities, hotlines near a camera and accidents as JSON.</p>
</asp:Content>
