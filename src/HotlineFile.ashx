<%@ WebHandler Class="LessonAPI.HotlineFile" %>
