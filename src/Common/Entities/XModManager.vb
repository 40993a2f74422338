Namespace Common.Entities

    ' A manager package: the classes that display, keep and edit a form's records
    Public Class XModManager
        Public Property Name As String
        Public Property Version As Version
        Public Property Assembly As String
        Public Property DisplayManager As String
        Public Property DataManager As String
        Public Property ControlManager As String
    End Class

End Namespace
