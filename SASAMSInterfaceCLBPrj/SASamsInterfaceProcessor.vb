Imports System.Data.OleDb

''' <summary>
''' Reads the school's EMIS number and district name from the SASAMS Access database, table
''' School, columns EmisNumber and DistrictName.
''' </summary>
Public Class SASamsInterfaceProcessor
    Private emisNumber, districtName As String

    Public Function retrieveEmisNumber(ByVal databasePath As String, ByVal databaseUserId As String, ByVal databasePassword As String) As Boolean
        Return readSchoolValue(databasePath, databaseUserId, databasePassword, "EmisNumber", emisNumber)
    End Function

    Public Function retrieveDistrictName(ByVal databasePath As String, ByVal databaseUserId As String, ByVal databasePassword As String) As Boolean
        Return readSchoolValue(databasePath, databaseUserId, databasePassword, "DistrictName", districtName)
    End Function

    Public Function getEmisNumber() As String
        Return emisNumber
    End Function

    Public Function getDistrictName() As String
        Return districtName
    End Function

    ''' <summary>
    ''' Reads the column of the School table's first row into value, Nothing when the database
    ''' holds none. Returns False when the database cannot be opened or read.
    ''' </summary>
    Private Function readSchoolValue(ByVal databasePath As String, ByVal databaseUserId As String, ByVal databasePassword As String, ByVal column As String, ByRef value As String) As Boolean
        Dim read As Object
        Try
            Using connection As New OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source=" + databasePath + ";User Id=" + databaseUserId + ";Jet OLEDB:Database Password=" + databasePassword)
                connection.Open()
                Using command As New OleDbCommand("SELECT " + column + " FROM School", connection)
                    read = command.ExecuteScalar()
                End Using
            End Using
        Catch
            Return False
        End Try
        If read Is Nothing OrElse IsDBNull(read) Then
            value = Nothing
        Else
            value = read.ToString
        End If
        Return True
    End Function
End Class
