Namespace LessonAPI
Partial Public Class ChangePasswordSuccess

End Class
End Namespace
