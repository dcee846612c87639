Imports System.Windows

Partial Public Class Application
    Inherits System.Windows.Application

    Sub New()
        ' Text boxes that update their number as it is typed keep a typed decimal point ("0.")
        ' instead of showing the value read back ("0").
        FrameworkCompatibilityPreferences.KeepTextBoxDisplaySynchronizedWithTextProperty = False
    End Sub

End Class
