' Stand-in for the ADOX COM library (Microsoft ADO Ext. for DDL and Security), which exists only on
' Windows. Only the member that DBClass calls is here.
Namespace ADOX

    Public Class Catalog

        ''' <summary>
        ''' Makes a new, empty database file at the Data Source of the connection string.
        ''' </summary>
        Public Function Create(ByVal ConnectString As String) As Object
            Throw New NotImplementedException("ADOX.Catalog.Create")
        End Function

    End Class

End Namespace
