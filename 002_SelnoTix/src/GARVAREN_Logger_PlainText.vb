' Writes log entries to a plain text file as multi-line blocks. Each public method first checks
' the matching level flag inherited from Logger_Base (TraceEnabled, DebugEnabled, InfoEnabled,
' WarnEnabled, ErrorEnabled or FatalEnabled). It then makes one Write call per line: an opening
' tag, a tab-indented timestamp, the message, any exception text, class, method and parameter
' lines, and a closing tag. Write appends to the file named by the inherited FullFileName and
' ignores any failure, so a lost line does not stop the rest of the block.
Imports System.IO
Imports System.Text

''' <summary>
''' Plain-text logger whose block format is shared by every level; only the tag name, the enabling
''' flag and which optional lines appear differ between methods.
''' </summary>
Public Class GARVAREN_Logger_PlainText
    Inherits Logger_Base
    Public Sub New()
        MyBase.New()
    End Sub

    ''' <summary>
    ''' Base output step used by all the level methods. It opens FullFileName in append mode, writes
    ''' one line, and closes the file again, so each line of a block is a separate open and append.
    ''' </summary>
    Friend Overrides Sub Write(msg As String)
        ' Any exception from opening or writing is caught and discarded, so this method does not
        ' throw to the caller and that single line is simply missing from the file.
        Try
            ' UTF-8 without a byte order mark keeps accented names, messages and parameters
            ' intact, and writes characters 0–127 exactly as ASCII does.
            Dim file = New StreamWriter(FullFileName, True, New UTF8Encoding(False))
            file.WriteLine(msg)
            ' Closing flushes the buffered line and releases the file handle before the next Write
            ' reopens the same file.
            file.Close()
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Example: WriteTrace("Saving") with tracing on gives four lines: "&lt;TRACE&gt;", a tab and
    ''' Now() formatted by the current culture, a tab and "Saving", then "&lt;/TRACE&gt;".
    ''' </summary>
    Friend Overrides Sub WriteTrace(msg As String)
        ' When the flag is off, the method returns before any output, and the message is not used
        ' at all.
        If Not (TraceEnabled) Then Exit Sub
        Write("<TRACE>")
        Write(vbTab & Now().ToString())
        ' A Nothing message concatenates as an empty string in Visual Basic, so the line holds
        ' just the tab.
        Write(vbTab & msg)
        Write("</TRACE>")
    End Sub
    ''' <summary>
    ''' Same block as the one-argument form, with a tab-indented "PARAMETERS:" line added after the
    ''' message.
    ''' </summary>
    Friend Overrides Sub WriteTrace(msg As String, methodParams As String)
        If Not (TraceEnabled) Then Exit Sub
        Write("<TRACE>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</TRACE>")
    End Sub
    ''' <summary>
    ''' Adds "CLASS:" and then "METHOD:" lines after the message; readers of the file can rely on
    ''' that order.
    ''' </summary>
    Friend Overrides Sub WriteTrace(msg As String, className As String, methodName As String)
        If Not (TraceEnabled) Then Exit Sub
        Write("<TRACE>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write("</TRACE>")
    End Sub
    ''' <summary>
    ''' This fullest trace form writes the message, then class, then method, then parameters, each
    ''' on its own tab-indented line.
    ''' </summary>
    Friend Overrides Sub WriteTrace(msg As String, className As String, methodName As String, methodParams As String)
        If Not (TraceEnabled) Then Exit Sub
        Write("<TRACE>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</TRACE>")
    End Sub

    ''' <summary>
    ''' This method writes no message line; the TRACESTART tag itself marks entry into the named
    ''' method. It is gated by the same TraceEnabled flag as WriteTrace.
    ''' </summary>
    Friend Overrides Sub TraceMethodStart(className As String, methodName As String, methodParams As String)
        If Not (TraceEnabled) Then Exit Sub
        Write("<TRACESTART>")
        Write(vbTab & Now().ToString())
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</TRACESTART>")
    End Sub

    ''' <summary>
    ''' Mirrors TraceMethodStart with TRACEEND tags, so a start block and its end block can be
    ''' paired by class and method name.
    ''' </summary>
    Friend Overrides Sub TraceMethodEnd(className As String, methodName As String, methodParams As String)
        If Not (TraceEnabled) Then Exit Sub
        Write("<TRACEEND>")
        Write(vbTab & Now().ToString())
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</TRACEEND>")
    End Sub

    ''' <summary>
    ''' Debug blocks use the same layout as trace blocks, gated by DebugEnabled instead.
    ''' </summary>
    Friend Overrides Sub WriteDebug(msg As String)
        If Not (DebugEnabled) Then Exit Sub
        Write("<DEBUG>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write("</DEBUG>")
    End Sub
    Friend Overrides Sub WriteDebug(msg As String, methodParams As String)
        If Not (DebugEnabled) Then Exit Sub
        Write("<DEBUG>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</DEBUG>")
    End Sub
    ''' <summary>
    ''' Class and method lines come after the message, as in the trace overloads.
    ''' </summary>
    Friend Overrides Sub WriteDebug(msg As String, className As String, methodName As String)
        If Not (DebugEnabled) Then Exit Sub
        Write("<DEBUG>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write("</DEBUG>")
    End Sub
    Friend Overrides Sub WriteDebug(msg As String, className As String, methodName As String, methodParams As String)
        If Not (DebugEnabled) Then Exit Sub
        Write("<DEBUG>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</DEBUG>")
    End Sub

    ''' <summary>
    ''' Info blocks follow the trace layout under the INFO tag, gated by InfoEnabled.
    ''' </summary>
    Friend Overrides Sub WriteInfo(msg As String)
        If Not (InfoEnabled) Then Exit Sub
        Write("<INFO>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write("</INFO>")
    End Sub
    Friend Overrides Sub WriteInfo(msg As String, methodParams As String)
        If Not (InfoEnabled) Then Exit Sub
        Write("<INFO>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</INFO>")
    End Sub
    Friend Overrides Sub WriteInfo(msg As String, className As String, methodName As String)
        If Not (InfoEnabled) Then Exit Sub
        Write("<INFO>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write("</INFO>")
    End Sub
    Friend Overrides Sub WriteInfo(msg As String, className As String, methodName As String, methodParams As String)
        If Not (InfoEnabled) Then Exit Sub
        Write("<INFO>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</INFO>")
    End Sub

    ''' <summary>
    ''' The flag checked here is WarnEnabled, while the tag written is WARNING.
    ''' </summary>
    Friend Overrides Sub WriteWarning(msg As String)
        If Not (WarnEnabled) Then Exit Sub
        Write("<WARNING>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write("</WARNING>")
    End Sub
    Friend Overrides Sub WriteWarning(msg As String, methodParams As String)
        If Not (WarnEnabled) Then Exit Sub
        Write("<WARNING>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</WARNING>")
    End Sub
    ''' <summary>
    ''' Same field order as the other three-argument overloads: message, class, method.
    ''' </summary>
    Friend Overrides Sub WriteWarning(msg As String, className As String, methodName As String)
        If Not (WarnEnabled) Then Exit Sub
        Write("<WARNING>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write("</WARNING>")
    End Sub
    Friend Overrides Sub WriteWarning(msg As String, className As String, methodName As String, methodParams As String)
        If Not (WarnEnabled) Then Exit Sub
        Write("<WARNING>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</WARNING>")
    End Sub

    ''' <summary>
    ''' Error blocks without an exception use the same four layouts as the lower levels, gated by
    ''' ErrorEnabled.
    ''' </summary>
    Friend Overrides Sub WriteError(msg As String)
        If Not (ErrorEnabled) Then Exit Sub
        Write("<ERROR>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write("</ERROR>")
    End Sub
    Friend Overrides Sub WriteError(msg As String, methodParams As String)
        If Not (ErrorEnabled) Then Exit Sub
        Write("<ERROR>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</ERROR>")
    End Sub
    Friend Overrides Sub WriteError(msg As String, className As String, methodName As String)
        If Not (ErrorEnabled) Then Exit Sub
        Write("<ERROR>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write("</ERROR>")
    End Sub
    Friend Overrides Sub WriteError(msg As String, className As String, methodName As String, methodParams As String)
        If Not (ErrorEnabled) Then Exit Sub
        Write("<ERROR>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</ERROR>")
    End Sub
    ''' <summary>
    ''' Only ex.Message is written; the exception type, stack trace and inner exceptions do not
    ''' appear in the file.
    ''' </summary>
    Friend Overrides Sub WriteError(msg As String, ex As Exception)
        If Not (ErrorEnabled) Then Exit Sub
        Write("<ERROR>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        ' If ex is Nothing, reading ex.Message throws here, outside Write's Try. The tag,
        ' timestamp and message lines are already written, the closing tag is not, and the
        ' exception reaches the caller.
        Write(vbTab & "EXCEPTION: " & ex.Message)
        Write("</ERROR>")
    End Sub
    Friend Overrides Sub WriteError(msg As String, ex As Exception, methodParams As String)
        If Not (ErrorEnabled) Then Exit Sub
        Write("<ERROR>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "EXCEPTION: " & ex.Message)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</ERROR>")
    End Sub
    ''' <summary>
    ''' In the exception forms, the EXCEPTION line comes directly after the message and before the
    ''' class and method lines.
    ''' </summary>
    Friend Overrides Sub WriteError(msg As String, ex As Exception, className As String, methodName As String)
        If Not (ErrorEnabled) Then Exit Sub
        Write("<ERROR>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "EXCEPTION: " & ex.Message)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write("</ERROR>")
    End Sub
    ''' <summary>
    ''' The fullest error block has seven lines between and including the tags: opening tag,
    ''' timestamp, message, exception message, class, method, parameters, closing tag.
    ''' </summary>
    Friend Overrides Sub WriteError(msg As String, ex As Exception, className As String, methodName As String, methodParams As String)
        If Not (ErrorEnabled) Then Exit Sub
        Write("<ERROR>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "EXCEPTION: " & ex.Message)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</ERROR>")
    End Sub

    ''' <summary>
    ''' Fatal blocks repeat every error layout under the FATAL tag, gated by the separate
    ''' FatalEnabled flag, so fatal output can stay on while ordinary errors are switched off.
    ''' </summary>
    Friend Overrides Sub WriteFatal(msg As String)
        If Not (FatalEnabled) Then Exit Sub
        Write("<FATAL>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write("</FATAL>")
    End Sub
    Friend Overrides Sub WriteFatal(msg As String, methodParams As String)
        If Not (FatalEnabled) Then Exit Sub
        Write("<FATAL>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</FATAL>")
    End Sub
    Friend Overrides Sub WriteFatal(msg As String, className As String, methodName As String)
        If Not (FatalEnabled) Then Exit Sub
        Write("<FATAL>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write("</FATAL>")
    End Sub
    Friend Overrides Sub WriteFatal(msg As String, className As String, methodName As String, methodParams As String)
        If Not (FatalEnabled) Then Exit Sub
        Write("<FATAL>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</FATAL>")
    End Sub
    ''' <summary>
    ''' As with WriteError, only the exception's Message is recorded, and a Nothing ex throws after
    ''' the first three lines are written.
    ''' </summary>
    Friend Overrides Sub WriteFatal(msg As String, ex As Exception)
        If Not (FatalEnabled) Then Exit Sub
        Write("<FATAL>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "EXCEPTION: " & ex.Message)
        Write("</FATAL>")
    End Sub
    Friend Overrides Sub WriteFatal(msg As String, ex As Exception, methodParams As String)
        If Not (FatalEnabled) Then Exit Sub
        Write("<FATAL>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "EXCEPTION: " & ex.Message)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</FATAL>")
    End Sub
    Friend Overrides Sub WriteFatal(msg As String, ex As Exception, className As String, methodName As String)
        If Not (FatalEnabled) Then Exit Sub
        Write("<FATAL>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "EXCEPTION: " & ex.Message)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write("</FATAL>")
    End Sub
    ''' <summary>
    ''' The order matches the matching WriteError overload: message, exception, class, method,
    ''' parameters.
    ''' </summary>
    Friend Overrides Sub WriteFatal(msg As String, ex As Exception, className As String, methodName As String, methodParams As String)
        If Not (FatalEnabled) Then Exit Sub
        Write("<FATAL>")
        Write(vbTab & Now().ToString())
        Write(vbTab & msg)
        Write(vbTab & "EXCEPTION: " & ex.Message)
        Write(vbTab & "CLASS: " & className)
        Write(vbTab & "METHOD: " & methodName)
        Write(vbTab & "PARAMETERS: " & methodParams)
        Write("</FATAL>")
    End Sub
End Class
