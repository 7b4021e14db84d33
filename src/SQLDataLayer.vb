' Wraps one SQL Server connection as a forward-and-back record cursor. GetRS, or OpenSP followed
' by OpenSPexec, fills a DataSet table named "MyTable", and the Move methods, BOF, EOF and Fields
' then walk that table through a shared row index. A stored procedure with parameters takes three
' steps: open it with the flag True, add each parameter, then call the matching Exec method. Most
' methods catch exceptions and answer False or Nothing instead of throwing.
Imports System.Data.SqlClient

Public Class SQLDataLayer
    ''' <summary>
    ''' Rows loaded by the last successful fill; BOF, EOF and the Move methods bound mintIndex with
    ''' it.
    ''' </summary>
    Private mintRecordCount As Integer
    ''' <summary>
    ''' Current row position: 0 after a fill with rows, -1 after an empty one; MoveNext can leave it
    ''' at RecordCount, one past the end.
    ''' </summary>
    Private mintIndex As Integer
    Private mblnBOF As Boolean
    Private mblnEOF As Boolean

    Private mobjCN As SqlConnection
    Private mobjCMD As SqlCommand
    Private mobjCommandBuilder As SqlCommandBuilder
    Private mobjAdapter As SqlDataAdapter
    Private mobjDS As DataSet
    ''' <summary>
    ''' Row that Fields reads and writes; the Move methods and Fields set it, and it is Nothing
    ''' until one of them does.
    ''' </summary>
    Private mobjRow As DataRow


    ''' <summary>
    ''' Hands out the DataSet field itself, so changes made through it are seen by Fields; it is
    ''' Nothing before any fill and after Close.
    ''' </summary>
    Public ReadOnly Property GetRSClone() As DataSet
        Get
            Return mobjDS
        End Get
    End Property

    Public ReadOnly Property RecordCount() As Integer
        Get
            Return mintRecordCount
        End Get
    End Property

    Public ReadOnly Property BOF() As Boolean
        Get
            If (mintIndex < 0) Then
                mblnBOF = True
            Else
                mblnBOF = False
            End If
            Return mblnBOF
        End Get
    End Property

    Public ReadOnly Property EOF() As Boolean
        Get
            ' With 3 rows, index 3 is EOF; with no rows, index -1 gives -1 > -1 as False, so an
            ' empty set is BOF but not EOF.
            If (mintIndex > mintRecordCount - 1) Then
                mblnEOF = True
            Else
                mblnEOF = False
            End If
            Return mblnEOF
        End Get
    End Property


    Public Function GetRS(ByVal strSQLa As String) As Boolean
        ' Create Adapter:
        mobjAdapter = New SqlDataAdapter

        ' Create SqlCommand object
        mobjAdapter.SelectCommand = New SqlCommand(strSQLa, mobjCN)
        ' CommandTimeout is in seconds, so a query may run 15 minutes before failing.
        mobjAdapter.SelectCommand.CommandTimeout = 900

        mobjCommandBuilder = New SqlCommandBuilder(mobjAdapter)
        Try
            ' Create DataSet:
            mobjDS = New DataSet

            ' Populate Schema:
            mobjAdapter.FillSchema(mobjDS, SchemaType.Source, "MyTable")

            ' Populate DataSet Table:
            mobjAdapter.Fill(mobjDS, "MyTable")

            mintRecordCount = mobjDS.Tables("MyTable").Rows.Count

            If (mintRecordCount > 0) Then
                mintIndex = 0
            Else
                mintIndex = -1
            End If
            Return True
        Catch ex As Exception
            ' If a step fails, mobjDS is already the new DataSet while mintRecordCount and
            ' mintIndex keep their earlier values.
            Return False
        End Try

    End Function

    ''' <summary>
    ''' With the flag False the procedure runs at once and the result of OpenSPexec is returned.
    ''' </summary>
    Public Function OpenSP(ByVal strSPnameA As String, Optional ByVal blnHasParametersA As Boolean = False) As Boolean
        ' Create Adapter:
        mobjAdapter = New SqlDataAdapter(strSPnameA, mobjCN)
        mobjAdapter.SelectCommand.CommandType = CommandType.StoredProcedure
        mobjAdapter.SelectCommand.CommandTimeout = 900

        Try
            If (blnHasParametersA) Then
                Return True
                ' YOU WILL NEED TO MANUALY RUN "OpenSPexec()
                ' Create Parameters
                ' Execute procedure 
            Else
                Return OpenSPexec()
            End If

        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Adds to the select command built by the most recent OpenSP, so it must come after that call
    ''' and before OpenSPexec.
    ''' </summary>
    Public Sub Parameters(ByVal strNameA As String, ByVal objTypeA As SqlDbType, ByVal objValueA As Object, Optional ByVal intSizeA As Integer = 0)
        ' YOU WILL NEED TO MANUALY RUN "OpenSPexec()
        AddParameter(mobjAdapter.SelectCommand.Parameters, strNameA, objTypeA, objValueA, intSizeA)
    End Sub

    ''' <summary>
    ''' Unlike GetRS there is no FillSchema call, so the table gets its columns from the result but
    ''' no key information.
    ''' </summary>
    Public Function OpenSPexec() As Boolean
        Try
            ' Create DataSet:
            mobjDS = New DataSet

            ' Populate DataSet Table:
            mobjAdapter.Fill(mobjDS, "MyTable")

            mintRecordCount = mobjDS.Tables("MyTable").Rows.Count
            If (mintRecordCount > 0) Then
                mintIndex = 0
            Else
                mintIndex = -1
            End If
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function


    Public Function OpenSP_NonQuery(ByVal strSPnameA As String, Optional ByVal blnHasParametersA As Boolean = False) As Boolean
        ' Create COMMAND
        mobjCMD = New SqlCommand
        mobjCMD.Connection = mobjCN
        mobjCMD.CommandType = CommandType.StoredProcedure

        mobjCMD.CommandText = strSPnameA

        Try
            If (blnHasParametersA) Then
                Return True
                ' YOU WILL NEED TO MANUALY RUN "OpenSP_NonQuery_Exec()
                ' Create Parameters
                ' Execute procedure 
            Else
                Return OpenSP_NonQuery_Exec()
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Parameters_NonQuery(ByVal strNameA As String, ByVal objTypeA As SqlDbType, ByVal objValueA As Object, Optional ByVal intSizeA As Integer = 0)
        ' YOU WILL NEED TO MANUALY RUN "OpenSP_NonQuery_Exec()
        AddParameter(mobjCMD.Parameters, strNameA, objTypeA, objValueA, intSizeA)
    End Sub

    ''' <summary>
    ''' Serves Parameters and Parameters_NonQuery, with the same sizes; Nothing goes as a database null.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal objParametersA As SqlParameterCollection, ByVal strNameA As String, ByVal objTypeA As SqlDbType, ByVal objValueA As Object, ByVal intSizeA As Integer)
        If intSizeA = 0 Then
            objParametersA.Add(strNameA, objTypeA).Value = If(objValueA, DBNull.Value)
        Else
            objParametersA.Add(strNameA, objTypeA, intSizeA).Value = If(objValueA, DBNull.Value)
        End If
    End Sub

    Public Function OpenSP_NonQuery_Exec() As Boolean
        Try
            ' The connection stays open after this call until Close, so a later call finds it open.
            If mobjCN.State = ConnectionState.Closed Then mobjCN.Open()
            ' The affected row count is discarded; True only means no exception was raised.
            mobjCMD.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Sub Close()
        Try
            ' If mobjCN is already Nothing this line throws, and the Catch ends the method with
            ' the other fields unchanged.
            mobjCN.Close()
            mobjCN = Nothing
            mobjDS = Nothing
            mobjRow = Nothing
            mobjCMD = Nothing
            mobjAdapter = Nothing
            mobjCommandBuilder = Nothing
        Catch ex As Exception
            ' PASS
        End Try
    End Sub

    Public Sub MoveFirst()
        ' On an empty set nothing moves and mintIndex stays -1.
        If (mintRecordCount > 0) Then
            mintIndex = 0
            mobjRow = mobjDS.Tables("MyTable").Rows(mintIndex)
        End If
    End Sub

    Public Sub MoveNext()
        ' The index may go one past the last row, and no further. mobjRow then keeps the previous row.
        If Not EOF Then mintIndex += 1
        ' With 3 rows, index 2 steps to 3, EOF turns True, and mobjRow keeps row 2.
        If Not EOF And mintRecordCount > 0 Then
            mobjRow = mobjDS.Tables("MyTable").Rows(mintIndex)
        End If
    End Sub

    Public Sub MovePrevious()
        ' From index 0 this steps to -1, where BOF is True and mobjRow keeps row 0; at -1 it stays
        ' put.
        If Not BOF Then mintIndex -= 1
        If Not BOF And mintRecordCount > 0 Then
            mobjRow = mobjDS.Tables("MyTable").Rows(mintIndex)
        End If
    End Sub

    Public Sub MoveLast()
        If (mintRecordCount > 0) Then
            mintIndex = mintRecordCount - 1
            mobjRow = mobjDS.Tables("MyTable").Rows(mintIndex)
        End If
    End Sub

    Public Function Fields(ByVal strFieldNameA As String, Optional ByVal objValueA As Object = Nothing) As Object
        If RecordCount > 0 Then
            ' Pulls an out-of-range index back onto a row, -1 to 0 or RecordCount to the last row,
            ' so reading Fields after running off the end turns EOF back to False.
            If BOF Then mintIndex = 0
            If EOF Then mintIndex = mintRecordCount - 1
            ' ALWAYS UPDATE POSITION 
            mobjRow = mobjDS.Tables("MyTable").Rows(mintIndex)
            Try
                ' A Nothing value means read; any other value is written into the in-memory row
                ' and read back, and an unknown column name yields Nothing.
                If objValueA Is Nothing Then
                    Return mobjRow(strFieldNameA)
                Else
                    mobjRow(strFieldNameA) = objValueA
                    Return mobjRow(strFieldNameA)
                End If
            Catch ex As Exception
                Return Nothing
            End Try
        Else
            Return Nothing
        End If
    End Function

    Public Function Execute(ByVal zSQL As String) As Boolean
        ' The connection is opened outside the Try, so a failure to open reaches the caller
        ' instead of returning False.
        If mobjCN.State = ConnectionState.Closed Then mobjCN.Open()

        Dim ocmd As New SqlCommand
        ocmd.CommandType = CommandType.Text
        ocmd.CommandTimeout = 900
        ocmd.CommandText = zSQL
        ocmd.Connection = mobjCN
        Try
            ocmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            Return False
        Finally
            ' Whatever the outcome, the connection is closed and mobjCN set to Nothing, so this
            ' object has no connection after Execute.
            mobjCN.Close()
            mobjCN = Nothing
        End Try
    End Function

    Public Sub New(ByVal zConnString As String)
        ' Only builds the connection; the fill, NonQuery and Execute paths open it when needed.
        mobjCN = New SqlConnection(zConnString)
    End Sub

End Class
