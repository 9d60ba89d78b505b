Imports System
Imports System.ComponentModel
Imports System.Drawing
Imports System.Windows.Forms
Imports Microsoft.Win32



Partial Public Class Form1
    Inherits System.Windows.Forms.Form

#Region " Windows Form-Designer-generated code "

#End Region

End Class
