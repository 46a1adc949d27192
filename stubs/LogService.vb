' Replacement for the log service (Log.Service.Manager.LogManager, Log.Service.Contract.Constants.LogMessageType),
' which no registry serves: appends each message to LogService.txt in the program's folder.

Namespace Log.Service.Contract.Constants
    Public Enum LogMessageType
        [Error]
    End Enum
End Namespace

Namespace Log.Service.Manager
    Public NotInheritable Class LogManager
        Public Shared ReadOnly Property Instance As New LogManager()

        Public Sub Write(ByVal mensaje As String, ByVal tipo As Contract.Constants.LogMessageType)
            SyncLock Me
                File.AppendAllText(Path.Combine(Application.StartupPath, "LogService.txt"),
                                   String.Format("{0:G} {1}: {2}", Date.Now, tipo, mensaje) & Environment.NewLine)
            End SyncLock
        End Sub
    End Class
End Namespace
