Option Strict On
Option Explicit On


Partial Public Class Assets
End Class
