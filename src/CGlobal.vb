''' <summary>
''' The site's own logging: each call appends one line to App_Data/Log.txt.
''' </summary>
Public Class CGlobal
    Public Sub Log(ByVal message As String, ByVal application As String, ByVal sourceFile As String)
        Dim line As String = String.Join(";", Date.Now.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture), application, sourceFile, message.Replace(vbCr, "").Replace(vbLf, " "))
        SyncLock GetType(CGlobal)
            IO.File.AppendAllText(IO.Path.Combine(Web.HttpRuntime.AppDomainAppPath, "App_Data", "Log.txt"), line & Environment.NewLine)
        End SyncLock
    End Sub
End Class
