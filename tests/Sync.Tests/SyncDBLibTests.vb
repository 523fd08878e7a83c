Imports MELRADEXDBLib4
Imports SyncDBLib

Public Class SyncDBLibTests
    ''' <summary>A value of the column's type, different for each n, that fits the column's length.</summary>
    Private Shared Function Sample(Col As DataColumn, n As Integer) As Object
        Select Case Type.GetTypeCode(Col.DataType)
            Case TypeCode.String : Return Left(Chr(65 + n Mod 26) & n, If(Col.MaxLength > 0, Col.MaxLength, 100))
            Case TypeCode.Int32 : Return n
            Case TypeCode.Int16 : Return CShort(n)
            Case TypeCode.Byte : Return CByte(n)
            Case TypeCode.Single : Return CSng(n + 0.5)
            Case TypeCode.Double : Return n + 0.25
            Case TypeCode.Decimal : Return n + 0.5D
            Case TypeCode.Boolean : Return n Mod 2 = 1
            Case TypeCode.DateTime : Return #1/2/2020 3:04:05 AM#.AddMinutes(n)
        End Select
        Throw New NotSupportedException(Col.DataType.Name)
    End Function

    <Fact>
    Public Sub DBTablesFillFromWrittenDataAndTypedRowsReadAndWriteEveryColumn()
        NewCommon()
        Using Tables As New DBTables
            ' A plain DataSet of the same tables and columns, one row each, written as XML.
            Dim Plain As New DataSet(Tables.DataSetName) With {.Namespace = Tables.Namespace}
            For Each T As DataTable In Tables.Tables
                Dim P As DataTable = Plain.Tables.Add(T.TableName)
                For Each C As DataColumn In T.Columns
                    P.Columns.Add(C.ColumnName, C.DataType)
                Next
                P.Rows.Add(T.Columns.Cast(Of DataColumn).Select(Function(C) Sample(C, C.Ordinal + 1)).ToArray())
            Next
            Dim Xml As New IO.StringWriter
            Plain.WriteXml(Xml, XmlWriteMode.IgnoreSchema)
            Tables.ReadXml(New IO.StringReader(Xml.ToString), XmlReadMode.IgnoreSchema)

            Assert.Equal(30, Tables.Tables.Count)
            For Each T As DataTable In Tables.Tables
                Assert.Equal(1, T.Rows.Count)
                Dim Row As DataRow = T.Rows(0)
                For Each C As DataColumn In T.Columns
                    Dim Prop = Row.GetType.GetProperty(C.ColumnName)
                    Assert.True(Sample(C, C.Ordinal + 1).Equals(Prop.GetValue(Row)), T.TableName & "." & C.ColumnName)
                    Prop.SetValue(Row, Sample(C, C.Ordinal + 40))
                    Assert.True(Sample(C, C.Ordinal + 40).Equals(Row(C)), T.TableName & "." & C.ColumnName)
                Next
            Next
            Assert.Same(Tables.MELRADEX_Control(0), Tables.MELRADEX_Control.FindByItemName("O40"))
        End Using
    End Sub

    <Fact>
    Public Sub ControlNumIncrementServesItsBlockAndAsksTheDatabaseAfter()
        Dim Common = NewCommon()
        Using Ado As New MELRADEXAdoNet(Common), Access As New SyncDBAccess(Common, Ado)
            Dim NextNum As Integer = 148, EndOfRange As Integer = 150
            Assert.Equal(149, Access.ControlNumIncrement("OrderNum", 50, False, NextNum, EndOfRange))
            Assert.Equal(149, NextNum)

            ' With check digits the next number is the next one whose last digit checks: 1 and 9.
            NextNum = 10 : EndOfRange = 1000
            Assert.Equal(19, Access.ControlNumIncrement("OrderNum", 50, True, NextNum, EndOfRange))

            ' The block is used up: the number comes from the database, here one that cannot be reached.
            Ado.SaveConnectionInfo("", "", "", "127.0.0.1,1", "SyncDB")
            Ado.DBConnString &= ";Connect Timeout=2"
            NextNum = 149 : EndOfRange = 150
            Assert.ThrowsAny(Of Exception)(Function() Access.ControlNumIncrement("OrderNum", 50, False, NextNum, EndOfRange))
            Assert.NotEqual(0, Common.MELRADEXErr_Number)
        End Using
    End Sub

    <Fact>
    Public Sub DataAdapterInitThatCannotReachTheDatabaseStopsDatabaseUse()
        Dim Common = NewCommon()
        Using Ado As New MELRADEXAdoNet(Common), Access As New SyncDBAccess(Common, Ado)
            Ado.SaveConnectionInfo("", "", "", "127.0.0.1,1", "SyncDB")
            Ado.DBConnString &= ";Connect Timeout=2"
            Assert.ThrowsAny(Of Exception)(Sub() Access.DataAdapterInit(Access.Tables.Schedules, False))
            Assert.False(Access.AllowDBUse)
        End Using
    End Sub
End Class
