' Stand-in for the maker's NORVORA helper library: the extensions, dialogue, error and log helpers
' that the plug-in calls.
Namespace NORVORA

    Public Module StringExtensions
        <Extension>
        Public Function FormatWith(format As String, ParamArray args As Object()) As String
            Return String.Format(format, args)
        End Function

        <Extension>
        Public Function ToFileInfo(path As String) As FileInfo
            Return New FileInfo(path)
        End Function
    End Module

    Public Module DirectoryInfoExtensions
        <Extension>
        Public Function CombineFile(directory As DirectoryInfo, fileName As String) As FileInfo
            Return New FileInfo(Path.Combine(directory.FullName, fileName))
        End Function
    End Module

    Public Module NumberExtensions
        <Extension>
        Public Function NumRound(value As Double, digits As Integer) As Double
            Return Math.Round(value, digits)
        End Function
    End Module

    Public Module AssemblyExtensions
        <Extension>
        Public Function LastWriteTime(assembly As Assembly) As Date
            Return File.GetLastWriteTime(assembly.Location)
        End Function

        <Extension>
        Public Function AssemblyVersion(assembly As Assembly) As Version
            Return assembly.GetName().Version
        End Function
    End Module

    Public Module J2Dialogue
        Public Enum DialogueIcon
            [Error] = MessageBoxIcon.Error
        End Enum

        Public Sub ErrorMsg(message As String, caption As String, owner As IWin32Window, icon As DialogueIcon)
            MessageBox.Show(owner, message, caption, MessageBoxButtons.OK, CType(icon, MessageBoxIcon))
        End Sub
    End Module

    Namespace J2EventArg
        Public Delegate Sub ReturnObjectEventHandler(sender As Object, ByRef ReturnObject As Object)
    End Namespace

    Namespace J2Errors
        Public Class myAppException
            Inherits Exception

            Public Sub New(message As String)
                MyBase.New(message)
            End Sub
        End Class
    End Namespace

    Namespace J2Logs
        Public Module modLog
            Public Sub LogError(ex As Exception, log As EventLog, eventID As Integer)
                Console.Error.WriteLine(ex.ToString())
            End Sub
        End Module
    End Namespace

    Public Module Utility
        Public ReadOnly Property DebugMode As Boolean
            Get
                Return Debugger.IsAttached
            End Get
        End Property
    End Module

End Namespace
