' Part of the SQL Server stand-in (see Program.vb): writes the TDS tokens of a reply.
Imports System.Globalization
Imports System.IO
Imports System.Text.RegularExpressions
Imports System.Text
Imports Mono.Data.Sqlite

''' <summary>
''' Builds a TDS reply in memory: every method appends to one shared stream, Token back-fills its
''' two-byte length after the body is written, and ToArray flushes and returns all bytes so far.
''' Results buffers every row before writing metadata, so that column types can follow the values.
''' </summary>
Public Class TokenWriter
    Private ReadOnly Data As New MemoryStream
    Private ReadOnly Writer As New BinaryWriter(Data, Encoding.Unicode)
    Private Shared ReadOnly Collation As Byte() = {&H9, &H4, &HD0, &H0, &H34}
    Private Shared ReadOnly DatePattern As New Regex("^\d{4}-\d{2}-\d{2} \d{2}:\d{2}:\d{2}(\.\d+)?$")

    Public Sub Bytes(ParamArray Values As Byte())
        Writer.Write(Values)
    End Sub

    Private Sub Text(ByVal Value As String)
        Writer.Write(CByte(Value.Length))
        Writer.Write(Encoding.Unicode.GetBytes(Value))
    End Sub

    ''' <summary>A token whose body its length comes before.</summary>
    Private Sub Token(ByVal Type As Byte, ByVal Body As Action)
        Writer.Write(Type)
        Dim LengthAt As Long = Data.Position
        Writer.Write(CUShort(0))
        Body()
        Dim EndAt As Long = Data.Position
        Data.Position = LengthAt
        Writer.Write(CUShort(EndAt - LengthAt - 2))
        Data.Position = EndAt
    End Sub

    Public Sub LoginAck(ByVal Database As String, ByVal PacketSize As Integer)
        Token(&HE3, Sub()
                        Bytes(1)
                        Text(Database)
                        Text(Database)
                    End Sub)
        Token(&HE3, Sub()
                        Bytes(7, 5)
                        Bytes(Collation)
                        Bytes(0)
                    End Sub)
        Token(&HAD, Sub()
                        Bytes(1, &H74, 0, 0, 4)
                        Text("SQL Server stand-in")
                        Bytes(16, 0, 0, 0)
                    End Sub)
        Token(&HE3, Sub()
                        Bytes(4)
                        Text(PacketSize.ToString())
                        Text(PacketSize.ToString())
                    End Sub)
        Done(&HFD, 0, 0)
    End Sub

    Public Sub Done(ByVal Type As Byte, ByVal Status As Integer, ByVal Count As Long)
        Writer.Write(Type)
        Writer.Write(CUShort(Status))
        Writer.Write(CUShort(0))
        Writer.Write(Count)
    End Sub

    Public Sub SqlError(ByVal Message As String)
        Token(&HAA, Sub()
                        ' Every error carries the same fixed number, state and class whatever the
                        ' message, where SQL Server sends those of the actual error.
                        Writer.Write(50000)
                        Bytes(1, 16)
                        Writer.Write(CUShort(Message.Length))
                        Writer.Write(Encoding.Unicode.GetBytes(Message))
                        Text("")
                        Text("")
                        Writer.Write(1)
                    End Sub)
    End Sub

    ''' <summary>COLMETADATA and the ROW tokens of one result; returns the row count.</summary>
    Public Function Results(ByVal Reader As SqliteDataReader) As Long
        Dim Rows As New List(Of Object())
        While Reader.Read()
            Dim Row(Reader.FieldCount - 1) As Object
            Reader.GetValues(Row)
            Rows.Add(Row)
        End While
        Dim Types(Reader.FieldCount - 1) As TypeCode
        Writer.Write(CByte(&H81))
        Writer.Write(CUShort(Reader.FieldCount))
        For i As Integer = 0 To Reader.FieldCount - 1
            Dim Column As Integer = i
            ' Unlike SQL Server, which sends each column's declared type, this stub infers the
            ' type from the column's non-null values and uses the reader's declared type only when
            ' there are none.
            Types(i) = ColumnType(Rows.Select(Function(r) r(Column)).Where(Function(v) Not IsDBNull(v)).ToList(), Reader.GetFieldType(i))
            Writer.Write(0)
            Writer.Write(CUShort(1))
            Select Case Types(i)
                Case TypeCode.Int32 : Bytes(&H26, 4)
                Case TypeCode.Int64 : Bytes(&H26, 8)
                Case TypeCode.Double : Bytes(&H6D, 8)
                Case TypeCode.Boolean : Bytes(&H68, 1)
                Case TypeCode.DateTime : Bytes(&H6F, 8)
                Case Else
                    Bytes(&HE7, &H40, &H1F)
                    Bytes(Collation)
            End Select
            Text(Reader.GetName(i))
        Next
        For Each Row As Object() In Rows
            Writer.Write(CByte(&HD1))
            For i As Integer = 0 To Row.Length - 1
                Dim Value As Object = Row(i)
                If IsDBNull(Value) Then
                    If Types(i) = TypeCode.String Then Writer.Write(UShort.MaxValue) Else Bytes(0)
                    Continue For
                End If
                Select Case Types(i)
                    Case TypeCode.Int32 : Bytes(4) : Writer.Write(Convert.ToInt32(Value))
                    Case TypeCode.Int64 : Bytes(8) : Writer.Write(Convert.ToInt64(Value))
                    Case TypeCode.Double : Bytes(8) : Writer.Write(Convert.ToDouble(Value))
                    Case TypeCode.Boolean : Bytes(1, CByte(If(CBool(Value), 1, 0)))
                    Case TypeCode.DateTime
                        Dim Time As DateTime = Convert.ToDateTime(Value, CultureInfo.InvariantCulture)
                        Bytes(8)
                        Writer.Write((Time.Date - New DateTime(1900, 1, 1)).Days)
                        Writer.Write(CUInt(Math.Round(Time.TimeOfDay.TotalMilliseconds * 0.3)))
                    Case Else
                        Dim Encoded As Byte() = Encoding.Unicode.GetBytes(Convert.ToString(Value, CultureInfo.InvariantCulture))
                        Writer.Write(CUShort(Encoded.Length))
                        Writer.Write(Encoded)
                End Select
            Next
        Next
        Return Rows.Count
    End Function

    ''' <summary>
    ''' The SQL Server type of a result column from its values: text that all reads as a stored date
    ''' is a datetime, integers that fit are int, any fraction makes it float.
    ''' </summary>
    Private Shared Function ColumnType(ByVal Values As List(Of Object), ByVal Declared As Type) As TypeCode
        If Values.Count = 0 Then Return If(Declared Is Nothing, TypeCode.String, Type.GetTypeCode(Declared))
        If Values.All(Function(v) TypeOf v Is String AndAlso DatePattern.IsMatch(CStr(v))) Then Return TypeCode.DateTime
        Dim Codes As TypeCode() = Values.Select(Function(v) Type.GetTypeCode(v.GetType())).Distinct().ToArray()
        If Codes.All(Function(c) c = TypeCode.Int32 OrElse c = TypeCode.Int64) Then
            Return If(Values.All(Function(v) Convert.ToInt64(v) >= Integer.MinValue AndAlso Convert.ToInt64(v) <= Integer.MaxValue), TypeCode.Int32, TypeCode.Int64)
        End If
        If Codes.All(Function(c) c = TypeCode.Int32 OrElse c = TypeCode.Int64 OrElse c = TypeCode.Double) Then Return TypeCode.Double
        Return If(Codes.Length = 1 AndAlso (Codes(0) = TypeCode.Boolean OrElse Codes(0) = TypeCode.DateTime), Codes(0), TypeCode.String)
    End Function

    Public Function ToArray() As Byte()
        Writer.Flush()
        Return Data.ToArray()
    End Function
End Class
