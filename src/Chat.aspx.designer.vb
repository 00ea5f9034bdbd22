Option Strict On
Option Explicit On

Partial Public Class Chat
End Class
