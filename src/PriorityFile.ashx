<%@ WebHandler Class="LessonAPI.PriorityFile" %>
