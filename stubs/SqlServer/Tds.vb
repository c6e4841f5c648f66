Imports System.Globalization

''' <summary>
''' A TDS response being built: tokens written in order, then sent as packets of the agreed size.
''' </summary>
Class Tds
    ' Latin1_General_CI_AS
    Public Shared ReadOnly Collation As Byte() = {9, 4, &HD0, 0, &H34}
    Private ReadOnly buffer As New MemoryStream
    Private ReadOnly w As New BinaryWriter(buffer)

    Public Shared Function U(text As String) As Byte()
        Return Encoding.Unicode.GetBytes(text)
    End Function

    Public Sub Raw(bytes As Byte())
        w.Write(bytes)
    End Sub

    Public Sub Done(token As Byte, status As Integer, command As Integer, count As Long)
        w.Write(token) : w.Write(CUShort(status)) : w.Write(CUShort(command)) : w.Write(count)
    End Sub

    ''' <summary>unit is 2 where the values are text, whose length goes in characters.</summary>
    Public Sub EnvChange(type As Byte, newValue As Byte(), oldValue As Byte(), Optional unit As Integer = 1)
        w.Write(CByte(&HE3)) : w.Write(CUShort(3 + newValue.Length + oldValue.Length)) : w.Write(type)
        w.Write(CByte(newValue.Length \ unit)) : w.Write(newValue)
        w.Write(CByte(oldValue.Length \ unit)) : w.Write(oldValue)
    End Sub

    Public Sub [Error](message As String)
        Dim text = U(message), server = U("127.0.0.1")
        w.Write(CByte(&HAA)) : w.Write(CUShort(15 + text.Length + server.Length))
        w.Write(50000) : w.Write(CByte(1)) : w.Write(CByte(16))
        w.Write(CUShort(text.Length \ 2)) : w.Write(text)
        w.Write(CByte(server.Length \ 2)) : w.Write(server)
        w.Write(CByte(0)) : w.Write(1)
    End Sub

    ''' <summary>A statement's outcome: its rows with their columns, or the count of rows it changed.</summary>
    Public Sub Result(r As NpgsqlDataReader, inProc As Boolean)
        Dim token = If(inProc, CByte(&HFF), CByte(&HFD))
        If r.FieldCount = 0 Then
            Done(token, &H11, 0, Math.Max(r.RecordsAffected, 0))
            Return
        End If
        Dim rows As New List(Of Object())
        While r.Read()
            Dim row(r.FieldCount - 1) As Object
            r.GetValues(row)
            rows.Add(row)
        End While
        Dim types(r.FieldCount - 1) As Byte, sizes(r.FieldCount - 1) As Byte, scales(r.FieldCount - 1) As Integer
        w.Write(CByte(&H81)) : w.Write(CUShort(r.FieldCount))
        For i = 0 To r.FieldCount - 1
            Select Case Type.GetTypeCode(r.GetFieldType(i))
                Case TypeCode.Int16 : types(i) = &H26 : sizes(i) = 2
                Case TypeCode.Int32 : types(i) = &H26 : sizes(i) = 4
                Case TypeCode.Int64 : types(i) = &H26 : sizes(i) = 8
                Case TypeCode.Boolean : types(i) = &H68 : sizes(i) = 1
                Case TypeCode.Single : types(i) = &H6D : sizes(i) = 4
                Case TypeCode.Double : types(i) = &H6D : sizes(i) = 8
                Case TypeCode.DateTime : types(i) = &H6F : sizes(i) = 8
                Case TypeCode.Decimal : types(i) = &H6C : sizes(i) = 17
                    For Each row In rows
                        If Not IsDBNull(row(i)) Then scales(i) = Math.Max(scales(i), Decimal.GetBits(row(i))(3) >> 16 And &HFF)
                    Next
                Case Else : types(i) = &HE7
            End Select
            w.Write(0UI) : w.Write(CUShort(1)) : w.Write(types(i))
            ' Columns are described only from the values' .NET types: all text as nvarchar(8000),
            ' and decimals as precision 38 with the largest scale found among the rows. SQL Server
            ' sends each column's declared type and length.
            If types(i) = &HE7 Then w.Write(CUShort(8000)) : w.Write(Collation) Else w.Write(sizes(i))
            If types(i) = &H6C Then w.Write(CByte(38)) : w.Write(CByte(scales(i)))
            Dim name = U(r.GetName(i))
            w.Write(CByte(name.Length \ 2)) : w.Write(name)
        Next
        For Each row In rows
            w.Write(CByte(&HD1))
            For i = 0 To row.Length - 1
                Dim v = row(i)
                If types(i) = &HE7 Then
                    Dim text = If(IsDBNull(v), Nothing, U(Convert.ToString(v, CultureInfo.InvariantCulture)))
                    w.Write(If(text Is Nothing, UShort.MaxValue, CUShort(text.Length)))
                    If text IsNot Nothing Then w.Write(text)
                ElseIf IsDBNull(v) Then
                    w.Write(CByte(0))
                Else
                    w.Write(sizes(i))
                    Select Case types(i)
                        Case &H26
                            If sizes(i) = 2 Then w.Write(CShort(v)) Else If sizes(i) = 4 Then w.Write(CInt(v)) Else w.Write(CLng(v))
                        Case &H68 : w.Write(CBool(v))
                        Case &H6D : If sizes(i) = 4 Then w.Write(CSng(v)) Else w.Write(CDbl(v))
                        Case &H6F
                            Dim d = CDate(v)
                            w.Write((d.Date - New Date(1900, 1, 1)).Days)
                            w.Write(CUInt(Math.Round(d.TimeOfDay.TotalMilliseconds * 0.3)))
                        Case &H6C
                            Dim bits = Decimal.GetBits(v)
                            Dim mantissa = (New BigInteger(CUInt(bits(2))) << 64 Or New BigInteger(CUInt(bits(1))) << 32 Or CUInt(bits(0))) *
                                           BigInteger.Pow(10, scales(i) - (bits(3) >> 16 And &HFF))
                            Dim bytes = mantissa.ToByteArray()
                            ReDim Preserve bytes(15)
                            w.Write(CByte(If(bits(3) < 0, 0, 1))) : w.Write(bytes)
                    End Select
                End If
            Next
        Next
        Done(token, &H11, &HC1, rows.Count)
    End Sub

    Public Sub Send(stream As Stream, size As Integer)
        Dim data = buffer.ToArray()
        buffer.SetLength(0)
        Dim at = 0, id = 1
        While at < data.Length
            Dim n = Math.Min(size - 8, data.Length - at)
            Dim last = If(at + n = data.Length, 1, 0)
            stream.Write({4, CByte(last), CByte((n + 8) >> 8), CByte((n + 8) And 255), 0, 0, CByte(id And 255), 0})
            stream.Write(data, at, n)
            at += n : id += 1
        End While
    End Sub
End Class
