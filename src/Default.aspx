<%@ Page AutoEventWireup="false" Inherits="LessonAPI._Default" %>
<!DOCTYPE html>
<html>
<head runat="server">
    <title>LessonAPI</title>
</head>
<body>
    <form id="form1" runat="server">
        <h2>LessonAPI</h2>
        <p>The JSON back end for cameras, hotlines, priorities and accidents.</p>
    </form>
</body>
</html>
