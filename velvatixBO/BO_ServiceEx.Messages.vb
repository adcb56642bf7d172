Imports System.Data.SqlClient
Imports velvatix.Helper
Imports System.Data.Linq
Imports FlexCel.Core
Imports FlexCel.XlsAdapter
Imports FlexCel.Render
Imports FlexCel.Report
Imports FlexCel.Pdf
Imports System.Drawing.Printing
Imports System.Drawing.Drawing2D
''' <summary>
''' MSGIN declares no fields or methods in this file.
''' </summary>
Public Class MSGIN
End Class
