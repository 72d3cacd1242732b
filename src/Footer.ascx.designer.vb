Option Strict On
Option Explicit On


Partial Public Class Footer
End Class
