' Stand-in for the host program's framework library (J2), which can't be had.
' Only the members that the plug-ins call, written from those callers.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.Text.RegularExpressions
Imports System.Xml.Linq

Namespace J2

    Public Module XDocumentExtensions
        <Extension>
        Public Function ToXMLString(xDoc As XDocument) As String
            Return If(xDoc.Declaration Is Nothing, "", xDoc.Declaration.ToString & Environment.NewLine) & xDoc.ToString
        End Function
    End Module

    Public Module StringExtensions
        <Extension>
        Public Function ToByteArray(str As String) As Byte()
            Return Text.Encoding.UTF8.GetBytes(str)
        End Function

        <Extension>
        Public Function IsNullOrEmpty(str As String) As Boolean
            Return String.IsNullOrEmpty(str)
        End Function

        <Extension>
        Public Function FormatWith(format As String, ParamArray args() As Object) As String
            Return String.Format(format, args)
        End Function

        <Extension>
        Public Function EnsureEndsWith(str As String, suffix As String) As String
            Return If(str.EndsWith(suffix), str, str & suffix)
        End Function

        <Extension>
        Public Function ToDirectoryInfo(path As String) As DirectoryInfo
            Return New DirectoryInfo(path)
        End Function

        Public Function Replicate(str As String, count As Integer) As String
            Return String.Concat(Enumerable.Repeat(str, count))
        End Function
    End Module

    Public Module OtherExtensions
        <Extension>
        Public Function ToHexString(bytes As Byte(), lowerCase As Boolean) As String
            Dim strHex = String.Concat(bytes.Select(Function(b) b.ToString("X2")))
            Return If(lowerCase, strHex.ToLowerInvariant, strHex)
        End Function

        <Extension>
        Public Function CombineDirectory(dir As DirectoryInfo, name As String) As DirectoryInfo
            Return New DirectoryInfo(Path.Combine(dir.FullName, name))
        End Function

        <Extension>
        Public Function CombineFile(dir As DirectoryInfo, name As String) As FileInfo
            Return New FileInfo(Path.Combine(dir.FullName, name))
        End Function

        <Extension>
        Public Sub MakeSureDirectoryExists(dir As DirectoryInfo)
            If Not dir.Exists Then dir.Create()
        End Sub

        ''' <summary>The messages of the exception and its inner ones, with the stack trace if asked.</summary>
        <Extension>
        Public Function GetFullErrorMessage(ex As Exception, includeStackTrace As Boolean) As String
            Dim lines As New List(Of String)
            Dim oEx = ex
            Do While oEx IsNot Nothing
                lines.Add($"{oEx.GetType.Name}: {oEx.Message}")
                oEx = oEx.InnerException
            Loop
            If includeStackTrace Then lines.Add(ex.StackTrace)
            Return String.Join(Environment.NewLine, lines)
        End Function

        <Extension>
        Public Function LastWriteTime(oAssembly As Assembly) As Date
            Return File.GetLastWriteTime(oAssembly.Location)
        End Function

        <Extension>
        Public Function AssemblyVersion(oAssembly As Assembly) As Version
            Return oAssembly.GetName.Version
        End Function
    End Module

    Public Module Formats
        Public Function SortableDateFormat(d As Date) As String
            Return d.ToString("yyyy-MM-dd")
        End Function
    End Module

    Public Module Text_Log_Files
        ''' <summary>Deletes all but the newest count .txt files in the folder.</summary>
        Public Sub KeepOnlyTopTextLogFiles(dir As DirectoryInfo, count As Integer, includeSubdirectories As Boolean)
            Dim files = dir.GetFiles("*.txt", If(includeSubdirectories, SearchOption.AllDirectories, SearchOption.TopDirectoryOnly))
            For Each oFile In files.OrderByDescending(Function(f) f.LastWriteTime).Skip(count)
                oFile.Delete()
            Next
        End Sub
    End Module

    Public Module mod_Caller_Info
        ''' <summary>Item1 is the calling method's name, Item2 its file and Item3 its line.</summary>
        Public Function GetCurrentMethodInfo(<CallerMemberName> Optional member As String = "", <CallerFilePath> Optional file As String = "", <CallerLineNumber> Optional line As Integer = 0) As Tuple(Of String, String, Integer)
            Return Tuple.Create(member, file, line)
        End Function
    End Module

    ''' <summary>Writes trace lines to a file, each with its time.</summary>
    Public Class myTextWriterTraceListener
        Inherits TextWriterTraceListener

        Public Sub New(fileName As String, name As String)
            MyBase.New(fileName, name)
        End Sub

        Public Overrides Sub WriteLine(message As String)
            MyBase.WriteLine($"{Now:yyyy-MM-dd HH:mm:ss.fff} {message}")
        End Sub
    End Class

    ''' <summary>Whether a modifier key is held, from the modifier keys that Windows Forms reports.</summary>
    Public Class VirtualKey
        Public Enum enumVKey
            VK_SHIFT = &H10
            VK_LCONTROL = &HA2
        End Enum

        ''' <summary>
        ''' VK_LCONTROL is read through Control.ModifierKeys, which doesn't tell the left Control
        ''' key from the right one, so either key counts as held here, unlike the Win32 key state of
        ''' VK_LCONTROL, which is the left key only.
        ''' </summary>
        Public Shared Function KeyState(key As enumVKey) As Boolean
            Dim held = If(key = enumVKey.VK_SHIFT, Keys.Shift, Keys.Control)
            Return (Control.ModifierKeys And held) = held
        End Function
    End Class

    Public Module Utility
        Public Function DebugMode() As Boolean
            Return Debugger.IsAttached
        End Function
    End Module

    Public Class clsUserInfo
        Public Property IsDealer As Boolean
    End Class

    Public Class clsApp
        Public Property AppName As String
        Public Property UserInfo As New clsUserInfo
    End Class

    Public Module Project_Public
        ''' <summary>The running host application; Nothing until a host sets it.</summary>
        Public oApp As clsApp = Nothing
    End Module

    Namespace J2Errors
        ''' <summary>An error meant for the user, as opposed to a fault in the program.</summary>
        Public Class myAppException
            Inherits Exception

            Public Sub New(message As String)
                MyBase.New(message)
            End Sub
        End Class
    End Namespace

    Namespace J2Logs
        ''' <summary>The host's event log: entries are written to the console.</summary>
        Public Module modLog
            Public Sub LogError(ex As Exception, Optional oSender As Object = Nothing, Optional EventID As Integer = 0)
                Console.Error.WriteLine($"ERROR {EventID}: {ex.GetFullErrorMessage(False)}")
            End Sub

            Public Sub WriteInfoToEventLog(message As String, Optional EventID As Integer = 0)
                Console.WriteLine($"INFO {EventID}: {message}")
            End Sub
        End Module
    End Namespace

    Namespace Controls
        ''' <summary>
        ''' A text box that takes only a number. DecimalAccuracyCode is "minimum,maximum" decimal
        ''' places: typing past the maximum is refused.
        ''' </summary>
        Public Class NumericTextBox
            Inherits TextBox

            Public Property DecimalAccuracyCode As String = "0,2"

            Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
                If Not Char.IsControl(e.KeyChar) Then
                    Dim strSeparator = Regex.Escape(Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator)
                    Dim strText = Text.Remove(SelectionStart, SelectionLength).Insert(SelectionStart, e.KeyChar)
                    e.Handled = Not Regex.IsMatch(strText, $"^-?\d*({strSeparator}\d{{0,{DecimalAccuracyCode.Split(","c).Last.Trim}}})?$")
                End If
                MyBase.OnKeyPress(e)
            End Sub
        End Class
    End Namespace

End Namespace
