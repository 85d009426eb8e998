Imports System.Runtime.Serialization
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
''' <summary>
''' A command record made of a type code, a 3 by 31 string grid and a free string, serialized by
''' name through ISerializable. Clone makes a deep copy by serializing with BinaryFormatter to
''' memory and reading it back, so every field must survive serialization.
''' </summary>
<Serializable()> _
Public Class CommandClass
    Implements ISerializable
    Public type As Integer
    'Must be cloneable
    Public Data(2, 30) As String
    Public DataString As String

    Public Overridable Sub GetObjectData(ByVal info As SerializationInfo, ByVal context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue("Type", type)
        info.AddValue("Data", Data)
        info.AddValue("DataString", DataString)
    End Sub
    Protected Sub New(ByVal info As SerializationInfo, ByVal context As StreamingContext)
        Dim a, b As Integer
        Dim temp(2, 30) As Integer
        type = info.GetInt32("Type")
        Try
            ' A grid stored as Integer(,) fails this cast; the catch reads it as integers and
            ' converts each value to text, where 5 becomes " 5" from Str and then "5" after Trim.
            Data = CType(info.GetValue("Data", Data.GetType), String(,))
        Catch
            temp = CType(info.GetValue("Data", temp.GetType), Integer(,))
            For a = 0 To 2
                For b = 0 To 30
                    Data(a, b) = Trim(Str(temp(a, b)))
                Next
            Next
        End Try
        DataString = info.GetString("DataString")
    End Sub

    Public Function Clone() As CommandClass
        Dim bf As New BinaryFormatter
        Dim ms As New MemoryStream
        bf.Serialize(ms, Me)
        ms.Position = 0
        Return DirectCast(bf.Deserialize(ms), CommandClass)

    End Function
    Public Sub New(ByVal hardcoded As Integer)
        type = 0
    End Sub

End Class
