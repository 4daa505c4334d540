''' <summary>
''' Declares frmDescription with an empty body and no members here.
''' </summary>
Public Class frmDescription


End Class
