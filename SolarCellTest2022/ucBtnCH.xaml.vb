''' <summary>
''' Declares the control's code-behind class; it adds no members or behavior.
''' </summary>
Public Class ucBtnCH


End Class
