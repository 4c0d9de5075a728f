' Stand-in for the maker's RallaNix library: the licence check. It never registers: IsRegistered
' is always False, and no key, setting, date or file changes that.
Public Class Registration

    Public Enum ProductEnum
        OrphanedAttachmentDeleter
    End Enum

    Public Enum RegistryHive
        CURRENT_USER
    End Enum

    Private ReadOnly strApplicationName As String
    Private ReadOnly strUrl As String

    Public Sub New(ByVal KeyPath As String, ByVal ApplicationName As String, ByVal Url As String, ByVal Hive As RegistryHive, ByVal Product As ProductEnum)
        strApplicationName = ApplicationName
        strUrl = Url
    End Sub

    Public ReadOnly Property IsRegistered() As Boolean
        Get
            Return False
        End Get
    End Property

    ' Tells the user that there is no trial, and where a licence can be bought.
    Public Sub ShowDR1NoTrialScreen()
        MsgBox(strApplicationName & " has no trial period.  A licence can be purchased at " & strUrl & ".", MsgBoxStyle.Information, strApplicationName)
    End Sub

End Class
