''' <summary>
''' Holds one list view reference, which stays Nothing until something assigns it.
''' </summary>
Public Class SecDocTab


    Public ListView As EF.Vault.Common.ListView = Nothing

End Class
