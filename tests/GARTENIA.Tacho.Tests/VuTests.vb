Public Class VuTests
End Class
