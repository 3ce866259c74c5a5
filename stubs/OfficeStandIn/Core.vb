' Stand-in for Microsoft Office, a host program that is not on this machine, and for its interop
' assemblies: what Word, Excel and PowerPoint share. A document, workbook, presentation or add-in is
' a plain file, and each of its lines name=value is a macro that Run answers. What Office is asked to
' do on screen or on disk is written to the console, one line each.
Imports System.IO

Namespace Microsoft.Office.Core

    Public Enum MsoTriState
        msoTrue = -1
        msoFalse = 0
    End Enum

    Public MustInherit Class OfficeApplication
        Private Shared lastHwnd As Integer = &H10000
        Public ReadOnly Hwnd As Integer = Threading.Interlocked.Increment(lastHwnd)
        Public ReadOnly Version As String = "16.0"
        Public Visible As Boolean
        Friend ReadOnly Files As New List(Of OfficeFile)

        Friend MustOverride Function CancelsClose(ByVal file As OfficeFile) As Boolean

        Friend Sub Show(ByVal what As String)
            Console.WriteLine(Me.GetType().Namespace.Split("."c).Last() & ": " & what)
        End Sub

        Public WriteOnly Property WindowState As Object
            Set(ByVal value As Object)
                Show("WindowState=" & value.ToString())
            End Set
        End Property

        Public WriteOnly Property Left As Single
            Set(ByVal value As Single)
                Show("Left=" & value)
            End Set
        End Property

        Public WriteOnly Property Top As Single
            Set(ByVal value As Single)
                Show("Top=" & value)
            End Set
        End Property

        Public WriteOnly Property Width As Single
            Set(ByVal value As Single)
                Show("Width=" & value)
            End Set
        End Property

        Public WriteOnly Property Height As Single
            Set(ByVal value As Single)
                Show("Height=" & value)
            End Set
        End Property

        ''' <summary>The value of the first line Macro=value in the open files; else error 1004, as Office raises.</summary>
        Public Function Run(ByVal Macro As String, ByVal ParamArray Args() As Object) As Object
            Show("Run " & Macro & "(" & String.Join(", ", Args) & ")")
            For Each file In Files
                For Each line In IO.File.ReadAllLines(file.FullName)
                    If line.StartsWith(Macro & "=") Then Return line.Substring(Macro.Length + 1)
                Next
            Next
            Throw New System.Runtime.InteropServices.COMException("No open file defines the macro " & Macro, &H800A03EC)
        End Function

        Public Sub Quit()
            Files.Clear()
            Show("Quit")
        End Sub
    End Class

    Public MustInherit Class OfficeFile
        Public FullName As String
        Public Saved As Boolean
        Friend App As OfficeApplication
        Private readOnlyFile As Boolean

        Friend Sub Open(ByVal app As OfficeApplication, ByVal fileName As String, ByVal readOnlyFile As Boolean)
            If Not File.Exists(fileName) Then Throw New FileNotFoundException("No such file: " & fileName, fileName)
            Me.App = app
            FullName = Path.GetFullPath(fileName)
            Me.readOnlyFile = readOnlyFile
        End Sub

        Public Sub Save()
            If readOnlyFile Then Throw New IOException(FullName & " is open read-only")
            Saved = True
            App.Show("Save " & FullName)
        End Sub

        ''' <summary>Raises the application's before-close event; a handler's Cancel keeps the file open.</summary>
        Public Sub Close()
            If App.CancelsClose(Me) Then Return
            App.Files.Remove(Me)
            App.Show("Close " & FullName)
        End Sub
    End Class

    Public Class OfficeFiles(Of T As {OfficeFile, New})
        Private ReadOnly app As OfficeApplication

        Friend Sub New(ByVal app As OfficeApplication)
            Me.app = app
        End Sub

        Public Function Open(ByVal FileName As String, Optional ByVal [ReadOnly] As Boolean = False) As T
            Dim file As New T
            file.Open(app, FileName, [ReadOnly])
            app.Files.Add(file)
            Return file
        End Function
    End Class

End Namespace
