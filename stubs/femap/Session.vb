' Stand-in for FEMAP's API, not FEMAP: the running session that GetObject attaches to. There is no
' COM here, so the session is the model file named by the environment variable FEMAP_MODEL.
Public Module Session

    ''' <summary>
    ''' Returns the model open in the session: FEMAP_MODEL's file, one element ID a line. With no
    ''' such file no session runs, and it throws as GetObject does when nothing runs.
    ''' </summary>
    Public Function GetObject(Optional PathName As String = Nothing, Optional [Class] As String = Nothing) As Object
        Dim modelFile As String = Environment.GetEnvironmentVariable("FEMAP_MODEL")
        If String.IsNullOrEmpty(modelFile) OrElse Not IO.File.Exists(modelFile) Then
            Throw New Exception("Cannot create ActiveX component.")
        End If
        Return New model(From line In IO.File.ReadAllLines(modelFile)
                         Where line.Trim() <> ""
                         Select Integer.Parse(line))
    End Function

End Module
