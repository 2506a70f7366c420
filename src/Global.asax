<%@ Application Inherits="LessonAPI.Global_asax" %>
