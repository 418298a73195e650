Option Explicit On

Imports System.IO.Compression
Imports System.Media

Partial Public Class Solnorix
    Inherits System.Windows.Forms.Form
End Class
