' Stand-in for Excel (Microsoft.Office.Interop.Excel): see Core.vb.
Namespace Microsoft.Office.Interop.Excel

    ''' <summary>
    ''' With no workbook open this throws InvalidOperationException, whereas Excel's ActiveWorkbook
    ''' gives Nothing.
    ''' </summary>
    Public Enum XlWindowState
        xlNormal = -4143
    End Enum

    <ProgId("Excel.Application")>
    Public Class Application
        Inherits OfficeApplication

        Public Event WorkbookBeforeClose(ByVal Wb As Workbook, ByRef Cancel As Boolean)
        Public DisplayAlerts As Boolean
        Public ReadOnly Workbooks As New OfficeFiles(Of Workbook)(Me)

        Public ReadOnly Property ActiveWorkbook As Workbook
            Get
                Return Files.OfType(Of Workbook)().Last()
            End Get
        End Property

        Friend Overrides Function CancelsClose(ByVal file As OfficeFile) As Boolean
            Dim cancel As Boolean
            RaiseEvent WorkbookBeforeClose(file, cancel)
            Return cancel
        End Function
    End Class

    Public Class Workbook
        Inherits OfficeFile
    End Class

End Namespace
