' Stand-in for PowerPoint (Microsoft.Office.Interop.PowerPoint): see Core.vb. An add-in's macros
' count while it is loaded.
Namespace Microsoft.Office.Interop.PowerPoint

    Public Enum PpAlertLevel
        ppAlertsNone = 1
        ppAlertsAll = 2
    End Enum

    Public Enum PpWindowState
        ppWindowNormal = 1
    End Enum

    <ProgId("PowerPoint.Application")>
    Public Class Application
        Inherits OfficeApplication

        Public Event PresentationBeforeClose(ByVal Pres As Presentation, ByRef Cancel As Boolean)
        Public DisplayAlerts As PpAlertLevel
        Public ReadOnly Presentations As New OfficeFiles(Of Presentation)(Me)
        Public ReadOnly AddIns As New AddIns With {.App = Me}

        ''' <summary>
        ''' With no presentation open this throws InvalidOperationException rather than PowerPoint's
        ''' COM error.
        ''' </summary>
        Public ReadOnly Property ActivePresentation As Presentation
            Get
                Return Files.OfType(Of Presentation)().Last()
            End Get
        End Property

        Friend Overrides Function CancelsClose(ByVal file As OfficeFile) As Boolean
            Dim cancel As Boolean
            RaiseEvent PresentationBeforeClose(file, cancel)
            Return cancel
        End Function
    End Class

    Public Class Presentation
        Inherits OfficeFile
    End Class

    Public Class AddIns
        Friend App As Application

        Public Function Add(ByVal Filename As String) As AddIn
            Dim addIn As New AddIn
            addIn.Open(App, Filename, True)
            Return addIn
        End Function

        Public Sub Remove(ByVal Index As Object)
            App.Files.RemoveAll(Function(file) TypeOf file Is AddIn AndAlso file.FullName = IO.Path.GetFullPath(Index))
        End Sub
    End Class

    Public Class AddIn
        Inherits OfficeFile

        ''' <summary>
        ''' Write-only here, while PowerPoint's Loaded can also be read. Because the setter removes
        ''' before it adds, setting msoTrue twice still leaves one entry.
        ''' </summary>
        Public WriteOnly Property Loaded As MsoTriState
            Set(ByVal value As MsoTriState)
                App.Files.Remove(Me)
                If value = MsoTriState.msoTrue Then App.Files.Add(Me)
            End Set
        End Property
    End Class

End Namespace
