' Stand-in for the maker's pRoMiSeProgramProperty library (not to be had): reads one program
' property from ProgramPropertyValue, the table the report code itself reads.
Imports POSMySQL.POSControl

Namespace pRoMiSeProgramProperty
    Public Class ProgramPropertyFunction
        ' programType and programID name the calling program in the maker's library; this
        ' database keeps one set of properties, so they select nothing here.
        Public Shared Function GetProgramPropertyValueInDB(ByVal dbUtil As CDBUtil, ByVal conn As MySqlConnection, ByVal programType As Integer, ByVal programID As Integer, ByVal propertyID As Integer, ByVal keyID As Integer) As Integer
            Using command As New MySqlCommand("SELECT KeyValue FROM ProgramPropertyValue WHERE PropertyID = @property AND KeyID = @key", conn)
                command.Parameters.AddWithValue("@property", propertyID)
                command.Parameters.AddWithValue("@key", keyID)
                Dim value As Object = command.ExecuteScalar()
                If value Is Nothing OrElse IsDBNull(value) Then Return 0
                Return CInt(value)
            End Using
        End Function
    End Class
End Namespace
