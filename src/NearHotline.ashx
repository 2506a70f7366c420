<%@ WebHandler Class="LessonAPI.NearHotline" %>
