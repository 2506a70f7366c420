<%@ WebHandler Class="LessonAPI.CCTVFile" %>
