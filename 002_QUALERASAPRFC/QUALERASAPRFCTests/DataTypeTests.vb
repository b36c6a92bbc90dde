''' <summary>
''' Checks that each RFC data type survives a round trip through native memory. The first test
''' writes typed values into a row of an internal table built by hand, then reads them back through
''' the same fields. The second test drives the type objects directly on a raw unmanaged buffer. It
''' covers upper-casing on copy and how pointer-held values with empty text are read. Neither test
''' logs on; a Connection is needed only for its ConnectionProps and their type registry.
''' </summary>
Public Class DataTypeTests
    Inherits StandIn

    ''' <summary>
    ''' Each value goes into a row of a native internal table and is read back from it.
    ''' </summary>
    <Fact>
    Public Sub EveryDataTypeComesBackFromNativeMemoryEqual()
        Using conn As New Connection
            ' The table is built from the properties of a connection that was never opened, and
            ' its fields are laid out in the order they are added.
            Dim t As Table = New Tables(conn.ConnectionProps).Add("TYPES")
            With t.Fields
                .Add("CHAR", RfcDataTypeEnum.TYPC, 10)
                .Add("NUMC", RfcDataTypeEnum.TYPNUM, 6)
                .Add("DATE", RfcDataTypeEnum.TYPDATE, 8)
                .Add("TIME", RfcDataTypeEnum.TYPTIME, 6)
                .Add("FLOAT", RfcDataTypeEnum.TYPFLOAT, 8)
                .Add("INT", RfcDataTypeEnum.TYPINT, 4)
                .Add("INT1", RfcDataTypeEnum.TYPINT1, 1)
                .Add("INT2", RfcDataTypeEnum.TYPINT2, 2)
                .Add("RAW", RfcDataTypeEnum.TYPX, 3)
                .Add("PACKED", RfcDataTypeEnum.TYPP, 7, 2)
                ' Turning off AutoRTrimValue makes this field use the untrimmed character type, so
                ' its value keeps its padding when read.
                .Add("TEXT", RfcDataTypeEnum.TYPC, 5).AutoRTrimValue = False
            End With
            ' CHAR, NUMC, DATE and TIME end at byte 10 + 6 + 8 + 6 = 30, so the expected offset of
            ' 32 places the float two bytes later.
            Assert.Equal(32, t.Fields("FLOAT").Offset)
            ' Values come in different shapes: NUMC and TIME as digit strings, DATE as a Date, RAW
            ' as a byte array and PACKED as a Decimal.
            t.Add(New String() {"CHAR", "NUMC", "DATE", "TIME", "FLOAT", "INT", "INT1", "INT2", "RAW", "PACKED", "TEXT"},
                  New Object() {"Ab c", "004711", New Date(2024, 12, 31), "235958", -0.125, -2000000000, 255, -32768, New Byte() {0, 128, 255}, -12345.67D, "x"})
            With t.Fields
                Assert.Equal("Ab c", .Item("CHAR").Value)
                Assert.Equal("004711", .Item("NUMC").Value)
                Assert.Equal(New Date(2024, 12, 31), .Item("DATE").Value)
                ' TIME is written as the text 235958 but is read back as a TimeSpan.
                Assert.Equal(New TimeSpan(23, 59, 58), .Item("TIME").Value)
                Assert.Equal(-0.125, .Item("FLOAT").Value)
                Assert.Equal(-2000000000, .Item("INT").Value)
                Assert.Equal(CByte(255), .Item("INT1").Value)
                Assert.Equal(CShort(-32768), .Item("INT2").Value)
                Assert.Equal(New Byte() {0, 128, 255}, .Item("RAW").Value)
                Assert.Equal(-12345.67D, .Item("PACKED").Value)
                ' The untrimmed field returns "x" padded with blanks to its length of 5.
                Assert.Equal("x    ", .Item("TEXT").Value)
            End With
            ' PACKED has 7 bytes and 2 decimals, and a 13-digit integer part does not fit, so the
            ' setter throws instead of truncating.
            Assert.Throws(Of OverflowException)(Sub() t.Fields("PACKED").Value = 1234567890123D)
        End Using
    End Sub

    <Fact>
    Public Sub TextIsUpperCasedWhenAskedAndZeroTerminatedValuesKeepEveryByte()
        Using conn As New Connection
            Dim buffer As IntPtr = Runtime.InteropServices.Marshal.AllocHGlobal(16)
            Try
                ' The last argument asks CopyMemory to upper-case, so "abc" lands as ABC in the
                ' first three bytes.
                conn.ConnectionProps.DataTypes(RfcDataTypeEnum.TYPC).CopyMemory(buffer, "abc", 3, 0, True)
                Assert.Equal("ABC", Runtime.InteropServices.Marshal.PtrToStringAnsi(buffer, 3))
                ' An embedded value points at zero-terminated text; an empty one is read too.
                Runtime.InteropServices.Marshal.WriteByte(buffer, 8, 0)
                ' The pointer stored at offset 0 leads to byte 8, which holds only the terminating
                ' zero.
                Runtime.InteropServices.Marshal.WriteIntPtr(buffer, New IntPtr(buffer.ToInt64 + 8))
                ' The XML type and the embedded-structure type both read that empty text as
                ' Nothing.
                Assert.Null(CType(New XmlDataType, IDataType).GetValue(buffer, 0, 0))
                Assert.Null(CType(New EmbeddedStructDataType, IDataType).GetValue(buffer, 0, 0))
            Finally
                Runtime.InteropServices.Marshal.FreeHGlobal(buffer)
            End Try
        End Using
    End Sub

End Class
