''' <summary>
''' Code-behind of a user control that adds nothing to its UserControl base.
''' </summary>
Public Class Assets
    Inherits System.Web.UI.UserControl

End Class
