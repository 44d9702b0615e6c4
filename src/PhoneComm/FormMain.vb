' Declares FormMain, a Windows Forms form, adding no members in this declaration.
Option Explicit On

Namespace PhoneComm
Public Class FormMain
    Inherits System.Windows.Forms.Form

End Class
End Namespace
