<%@ WebHandler Class="LessonAPI.Accidents" %>
