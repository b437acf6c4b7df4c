''' <summary>
''' Writes exceptions as formatted text entries to a per-type log file in a Log folder beside the
''' application, and saves objects as XML files. Both public error entry points pass the exception
''' to one formatter, which rotates older logs before it appends the new entry. Rotation keeps up to
''' four numbered backups. It runs only while bolReName is True, and the first rotation clears that
''' flag, so it happens once per run unless something sets the flag again.
''' </summary>
Module MError
    Private strLogDir As String = IO.Path.Combine(My.Application.Info.DirectoryPath, "Log")
    ' # Definition der Log-Datei
    Private strLogFile As String = String.Concat(My.Application.Info.ProductName, ".{0}.log")

    ''' <summary>
    ''' Cleared after the first rotation, so later entries in the same run are appended to the same
    ''' file.
    ''' </summary>
    Public bolReName As Boolean = True

#Region "Error-Handling"

    Enum eLogType
        [Error]
        Info
    End Enum

    ''' <summary>
    ''' The signature matches the UnhandledException event handler; ExceptionObject is cast to
    ''' Exception and must be one.
    ''' </summary>
    Public Sub Fehlerbehandlung(sender As Object, e As UnhandledExceptionEventArgs)
        Fehlerbehandlung_Msg(DirectCast(e.ExceptionObject, Exception))
    End Sub

    Public Sub Fehlerbehandlung_ex(ex As Exception)
        Fehlerbehandlung_Msg(ex)
    End Sub

    Private Sub Fehlerbehandlung_Msg(ex As Exception)
        Dim st As New StackTrace(ex, True)
        ' Frame 0 is where the exception was thrown; its line and column read 0 when no debug
        ' symbols are available.
        Dim sf As StackFrame = st.GetFrame(0)

        Dim msg As String = Now.ToLongDateString & ", " & Now.ToLongTimeString & vbNewLine &
            "Source:     " & ex.Source & vbNewLine &
            "TargetSite: " & ex.TargetSite.ToString & vbNewLine &
            "Message:    " & ex.Message & vbNewLine &
            "StackTrace: " & vbNewLine & ex.StackTrace.Replace("C:\Users\developer\Dropbox\Dokumente\Programmierung\VB 2015\nfo4MPv3\", "") & vbNewLine &
            "ErrorLine:  " & sf.GetFileLineNumber.ToString & ":" & sf.GetFileColumnNumber.ToString & vbNewLine &
            StrDup(80, "-") & vbNewLine & vbNewLine
        ' The Log folder must exist before rotation and the append.
        IO.Directory.CreateDirectory(strLogDir)
        ReNameLog(eLogType.Error)
        My.Computer.FileSystem.WriteAllText(GetLogFile(eLogType.Error), msg, True)
    End Sub

    ''' <summary>
    ''' Deletes backup .4, then shifts .3 to .4, .2 to .3 and .1 to .2, and finally moves the
    ''' current log to .1; counting down means no move hits a file that still exists.
    ''' </summary>
    Private Sub ReNameLog(ByVal Type As eLogType)
        If bolReName Then
            Dim f As String = GetLogFile(Type)
            Dim f_new As String = IO.Path.Combine(strLogDir, My.Application.Info.ProductName & "." & Type.ToString & ".{0}.log")
            If (IO.File.Exists(String.Format(f_new, 4))) Then
                IO.File.Delete(String.Format(f_new, 4))
            End If
            For i As Int32 = 3 To 1 Step -1
                If (IO.File.Exists(String.Format(f_new, i))) Then
                    IO.File.Move(String.Format(f_new, i), String.Format(f_new, i + 1))
                End If
            Next
            If (IO.File.Exists(f)) Then
                IO.File.Move(f, String.Format(f_new, 1))
            End If
            bolReName = False
        End If
    End Sub

    Private Function GetLogFile(ByVal Type As eLogType) As String
        Return IO.Path.Combine(strLogDir, String.Format(strLogFile, Type.ToString))
    End Function
#End Region

    ''' <summary>
    ''' XML-Datei speichern.
    ''' </summary>
    Public Sub Serialize(ByVal Filename As String, ByVal obj As Object)
        ' Nothing is skipped silently; an error while deleting the old file is swallowed, and
        ' File.Create then overwrites it or throws.
        If IsNothing(obj) Then Return
        Try
            If (IO.File.Exists(Filename)) Then
                IO.File.Delete(Filename)
            End If
        Catch ex As Exception

        End Try
        Dim Writer As New System.Xml.Serialization.XmlSerializer(obj.GetType)
        Using file As System.IO.FileStream = System.IO.File.Create(Filename)
            Writer.Serialize(file, obj)
        End Using
    End Sub
End Module
