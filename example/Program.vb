Imports MySql.Data.MySqlClient
Imports POSInventoryStockCardModule
Imports POSMySQL.POSControl

' Prints the summary stock card of some shops between two dates:
'   StockCardExample "<connection string>" <shop IDs, e.g. 1,2> <from yyyy-MM-dd> <to yyyy-MM-dd>
Module Program
    ''' <summary>
    ''' Main's return value is the process exit code: 2 when fewer than four arguments are given, 1
    ''' when the library reports failure, and 0 after the table is printed.
    ''' </summary>
    Function Main(ByVal args() As String) As Integer
        If args.Length < 4 Then
            Console.WriteLine("usage: StockCardExample <connection string> <shop IDs> <from yyyy-MM-dd> <to yyyy-MM-dd>")
            Return 2
        End If
        ' Year, month and day go to the library as numbers, and the library checks the date.
        Dim dateFrom() As Integer = Array.ConvertAll(args(2).Split("-"c), AddressOf Integer.Parse)
        ' Splitting "2026-11-30" on '-' gives {2026, 11, 30}, so index 0 is the year and index 2
        ' the day, and the call below passes day, month, year in that order. A part that is not a
        ' number makes Integer.Parse throw before any connection is opened.
        Dim dateTo() As Integer = Array.ConvertAll(args(3).Split("-"c), AddressOf Integer.Parse)
        Dim dbUtil As New CDBUtil
        Dim columns As DataTable = Nothing, data As DataTable = Nothing, resultText As String = ""
        Using conn As New MySqlConnection(args(0))
            conn.Open()
            ' The shop IDs go through as the raw argument text. The columns table, the data table
            ' and the message come back through the last three ByRef arguments, and on False only
            ' the message is used.
            If Not StockCardModule.CreateStockCardForBackOffice(dbUtil, conn, False, args(1), dateFrom(2), dateFrom(1), dateFrom(0), _
                    dateTo(2), dateTo(1), dateTo(0), -1, -1, "", 0, 0, 0, 0, "Example", 2, columns, data, resultText) Then
                Console.WriteLine(resultText)
                Return 1
            End If
        End Using
        ' The first three cells are fixed; each row of the columns table then adds one column,
        ' taking its caption from GroupHeader and its field from ColumnName, in the same order as
        ' the cells below.
        Dim captions As New List(Of String) From {"Code", "Material", "Unit"}
        For Each column As DataRow In columns.Rows
            captions.Add(CStr(column("GroupHeader")))
        Next
        captions.Add("In large units")
        Console.WriteLine(String.Join(vbTab, captions))
        For Each row As DataRow In data.Rows
            Dim cells As New List(Of String) From {row("MaterialCode").ToString(), row("MaterialName").ToString(), row("UnitName").ToString()}
            ' A MaterialID of "-1" marks a row that is not a single material: its name cell shows
            ' the department name, or the group name when the department name is empty.
            If row("MaterialID").ToString() = "-1" Then
                cells(1) = If(row("MaterialDeptName").ToString() <> "", row("MaterialDeptName").ToString(), row("MaterialGroupName").ToString())
            End If
            For Each column As DataRow In columns.Rows
                cells.Add(row(CStr(column("ColumnName"))).ToString())
            Next
            cells.Add(row("AmountInLargeUnit").ToString())
            Console.WriteLine(String.Join(vbTab, cells))
        Next
        Return 0
    End Function
End Module
