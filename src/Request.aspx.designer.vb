Option Strict On
Option Explicit On


Partial Public Class Request

End Class
