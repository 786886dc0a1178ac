Partial Public Class LogoutPage
End Class
