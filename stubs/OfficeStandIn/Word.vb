' Stand-in for Word (Microsoft.Office.Interop.Word): see Core.vb.
Namespace Microsoft.Office.Interop.Word

    Public Enum WdAlertLevel
        wdAlertsNone = 0
        wdAlertsAll = -1
    End Enum

    Public Enum WdWindowState
        wdWindowStateNormal = 0
    End Enum

    <ProgId("Word.Application")>
    Public Class Application
        Inherits OfficeApplication

        Public Event DocumentBeforeClose(ByVal Doc As Document, ByRef Cancel As Boolean)
        Public DisplayAlerts As WdAlertLevel
        Public ReadOnly Documents As New OfficeFiles(Of Document)(Me)
        Public ReadOnly ActiveWindow As New Window With {.Hwnd = Hwnd}

        ''' <summary>
        ''' With no document open this throws InvalidOperationException, where Word raises a COM
        ''' error.
        ''' </summary>
        Public ReadOnly Property ActiveDocument As Document
            Get
                Return Files.OfType(Of Document)().Last()
            End Get
        End Property

        Friend Overrides Function CancelsClose(ByVal file As OfficeFile) As Boolean
            Dim cancel As Boolean
            RaiseEvent DocumentBeforeClose(file, cancel)
            Return cancel
        End Function
    End Class

    Public Class Document
        Inherits OfficeFile
    End Class

    Public Class Window
        Public Hwnd As Integer
    End Class

End Namespace
