' Reads invoice rows from one database and copies them, with a printed-document value, into a
' table in a second database. It also records and looks up completion rows there, one per route,
' company and day. Each method opens its own connection from the shared connection string, runs
' one parameterized command and closes the connection in Finally. GetInvoice returns rows whose
' column names match what InsertInDB reads from a DataRow, so a row from the first can be passed
' to the second. The database names come from settings and are spliced into the SQL text, while
' all values go as parameters.
Imports System.Data
Imports System.Data.Sql
Imports System.Data.SqlClient

Public Class clsData
   ''' <summary>
   ''' Read from settings once, when the class is first used, and shared by every instance. It is
   ''' held as Object and converted when passed to the SqlConnection constructor.
   ''' </summary>
   Private Shared m_ConnectionString As Object = My.Settings.DBConn

   Public Sub New()
       MyBase.New()
   End Sub

   ''' <summary>
   ''' Returns the matching invoice rows, an empty table when none match, or Nothing on any error,
   ''' so callers must tell those three cases apart. A Nothing serie or docnum fails at Trim inside
   ''' the Try, so it also yields Nothing.
   ''' </summary>
   Public Function GetInvoice(ByVal serie As String, ByVal docnum As String) As DataTable

       Dim dt As New DataTable
       Dim oInspConnection As New SqlConnection(m_ConnectionString)

       Try
           ' The selected column names become the DataTable's column names, which InsertInDB later
           ' indexes by name.
           Dim cmd As New SqlCommand(" SELECT [DOC_ENTRY]  ,[SYSTEM_COMPANY_ID]  ,[DOC_NUM]  ,[CANCELED]  ,[PRINTED]  ,[DOC_DATE]  ,[CARD_CODE]  ,[CARD_NAME]  ,[DOC_TOTAL]  ,[PAID_TO_DATE]  ,[SLP_CODE]  ,[CREATE_DATE]  ,[SERIES]  ,[ROUTE_ID]  FROM [" & My.Settings.eSFADB & "].[dbo].[T_INVOICE]  WHERE SERIES = @serie and DOC_NUM = @docnum", oInspConnection)
           ' Both keys are trimmed before matching, so " A " and "A" find the same rows.
           cmd.Parameters.AddWithValue("@serie", serie.Trim)
           cmd.Parameters.AddWithValue("@docnum", docnum.Trim)
           cmd.CommandType = CommandType.Text
           If oInspConnection.State = ConnectionState.Closed Then
               oInspConnection.Open()
           End If
           dt.Load(cmd.ExecuteReader())
       Catch ex As Exception
           Return Nothing
       Finally
           ' Runs after either return, so the connection is closed whether the load succeeds or
           ' fails.
           oInspConnection.Close()
       End Try

       Return dt

   End Function
   ''' <summary>
   ''' Copies the fourteen columns that GetInvoice selects from misDatos into the docs table, adding
   ''' documento as PRINTED_DOC. A row lacking any of those columns throws at its indexer, and every
   ''' error is rethrown to the caller rather than returned as False.
   ''' </summary>
   Public Function InsertInDB(ByVal misDatos As DataRow, ByVal documento As String) As Boolean
       Dim baseConn As SqlConnection = New SqlConnection(m_ConnectionString)
       Try
           Dim oCmd As New SqlCommand(" INSERT INTO [" & My.Settings.eSFADocsDB & "].[dbo].[T_INVOICE_DOC] " _
                        & " ([DOC_ENTRY] " _
                        & " ,[SYSTEM_COMPANY_ID] " _
                        & " ,[DOC_NUM] " _
                        & " ,[CANCELED] " _
                        & " ,[PRINTED] " _
                        & " ,[DOC_DATE] " _
                        & " ,[CARD_CODE] " _
                        & " ,[CARD_NAME] " _
                        & " ,[DOC_TOTAL] " _
                        & " ,[PAID_TO_DATE] " _
                        & " ,[SLP_CODE] " _
                        & " ,[CREATE_DATE] " _
                        & " ,[SERIES] " _
                        & " ,[ROUTE_ID] " _
                        & " ,[PRINTED_DOC]) " _
                        & " VALUES " _
                        & " (@DOC_ENTRY " _
                        & " ,@SYSTEM_COMPANY_ID " _
                        & " ,@DOC_NUM " _
                        & " ,@CANCELED " _
                        & " ,@PRINTED " _
                        & " ,@DOC_DATE " _
                        & " ,@CARD_CODE " _
                        & " ,@CARD_NAME " _
                        & " ,@DOC_TOTAL " _
                        & " ,@PAID_TO_DATE " _
                        & " ,@SLP_CODE " _
                        & " ,@CREATE_DATE " _
                        & " ,@SERIES " _
                        & " ,@ROUTE_ID " _
                        & " ,@PRINTED_DOC) ", baseConn)
           oCmd.Parameters.AddWithValue("@DOC_ENTRY", misDatos("DOC_ENTRY"))
           oCmd.Parameters.AddWithValue("@SYSTEM_COMPANY_ID", misDatos("SYSTEM_COMPANY_ID"))
           oCmd.Parameters.AddWithValue("@DOC_NUM", misDatos("DOC_NUM"))
           oCmd.Parameters.AddWithValue("@CANCELED", misDatos("CANCELED"))
           oCmd.Parameters.AddWithValue("@PRINTED", misDatos("PRINTED"))
           oCmd.Parameters.AddWithValue("@DOC_DATE", misDatos("DOC_DATE"))
           oCmd.Parameters.AddWithValue("@CARD_CODE", misDatos("CARD_CODE"))
           oCmd.Parameters.AddWithValue("@CARD_NAME", misDatos("CARD_NAME"))
           oCmd.Parameters.AddWithValue("@DOC_TOTAL", misDatos("DOC_TOTAL"))
           oCmd.Parameters.AddWithValue("@PAID_TO_DATE", misDatos("PAID_TO_DATE"))
           oCmd.Parameters.AddWithValue("@SLP_CODE", misDatos("SLP_CODE"))
           oCmd.Parameters.AddWithValue("@CREATE_DATE", misDatos("CREATE_DATE"))
           oCmd.Parameters.AddWithValue("@SERIES", misDatos("SERIES"))
           oCmd.Parameters.AddWithValue("@ROUTE_ID", misDatos("ROUTE_ID"))
           ' A Nothing documento is stored as an empty string.
           oCmd.Parameters.AddWithValue("@PRINTED_DOC", If(documento, String.Empty))
           ' In debug mode the command text is appended to errores.txt in the working directory.
           ' It holds the @ placeholders, not the values sent.
           If My.Settings.inDebug Then
               Dim sw As New System.IO.StreamWriter("errores.txt", True)
               sw.WriteLine(oCmd.CommandText)
               sw.Close()
           End If

           oCmd.CommandType = CommandType.Text
           If baseConn.State = ConnectionState.Closed Then
               baseConn.Open()
           End If
           ' The affected-row count is converted to Boolean, so one inserted row gives True and
           ' zero rows give False.
           Return (oCmd.ExecuteNonQuery)
       Catch ex As Exception
           Throw ex
       Finally
           baseConn.Close()
       End Try
   End Function

   ''' <summary>
   ''' Looks up the completion row for a route, company and day. As with GetInvoice, an empty table
   ''' means no row was found and Nothing means an error occurred.
   ''' </summary>
   Public Function GetCompleteDay(ByVal Ruta As String, ByVal Empresa As String, ByVal Fecha As DateTime) As DataTable

       Dim dt As New DataTable
       Dim oInspConnection As New SqlConnection(m_ConnectionString)

       Try
           Dim cmd As New SqlCommand(" SELECT [SYSTEM_COMPANY_ID]  ,[ROUTE_ID]  ,[DOC_DATE]  ,[CREATE_DATE]  ,[PRINTED_DOC]  FROM " & My.Settings.eSFADocsDB & ".[dbo].[T_COMPLETE_DAY]  WHERE ROUTE_ID = @Ruta " _
                                     & " AND DOC_DATE = @Fecha " _
                                     & " AND SYSTEM_COMPANY_ID = @Empresa ", oInspConnection)
           ' Nothing for Ruta or Empresa is sent as an empty string, so it matches only rows
           ' stored with empty values, which is how InsertCompDayInDB stores them.
           cmd.Parameters.AddWithValue("@Ruta", If(Ruta, String.Empty))
           ' DOC_DATE is matched exactly, so only a Fecha with the same time as the one
           ' inserted finds the row.
           cmd.Parameters.AddWithValue("@Fecha", Fecha)
           cmd.Parameters.AddWithValue("@Empresa", If(Empresa, String.Empty))
           cmd.CommandType = CommandType.Text
           If oInspConnection.State = ConnectionState.Closed Then
               oInspConnection.Open()
           End If
           dt.Load(cmd.ExecuteReader())
       Catch ex As Exception
           Return Nothing
       Finally
           oInspConnection.Close()
       End Try

       Return dt
   End Function
   ''' <summary>
   ''' Records a completed day. Fecha goes into DOC_DATE unchanged, and GetCompleteDay later matches
   ''' it against that column.
   ''' </summary>
   Public Function InsertCompDayInDB(ByVal Ruta As String, ByVal Empresa As String, ByVal Fecha As DateTime, ByVal documento As String) As Boolean
       Dim baseConn As SqlConnection = New SqlConnection(m_ConnectionString)
       Try
           Dim oCmd As New SqlCommand(" INSERT INTO [" & My.Settings.eSFADocsDB & "].[dbo].[T_COMPLETE_DAY] " _
                                       & " ([SYSTEM_COMPANY_ID] " _
                                       & " ,[ROUTE_ID] " _
                                       & " ,[DOC_DATE] " _
                                       & " ,[CREATE_DATE] " _
                                       & " ,[PRINTED_DOC]) " _
                                       & " VALUES " _
                                       & " ( @Empresa " _
                                       & " , @Ruta " _
                                       & " , @Fecha " _
                                       & " , @FechaCreacion " _
                                       & " , @documento ) ", baseConn)
           oCmd.Parameters.AddWithValue("@Empresa", If(Empresa, String.Empty))
           oCmd.Parameters.AddWithValue("@Ruta", If(Ruta, String.Empty))
           ' The dates go as datetime values, not text, so the session's date language can't
           ' swap day and month.
           oCmd.Parameters.AddWithValue("@Fecha", Fecha)
           ' CREATE_DATE gets Fecha with its time cut off, so a Fecha at 14:30 stores 00:00 of the
           ' same day.
           oCmd.Parameters.AddWithValue("@FechaCreacion", Fecha.Date)
           oCmd.Parameters.AddWithValue("@documento", If(documento, String.Empty))
           If My.Settings.inDebug Then
               Dim sw As New System.IO.StreamWriter("errores.txt", True)
               sw.WriteLine(oCmd.CommandText)
               sw.Close()
           End If

           oCmd.CommandType = CommandType.Text
           If baseConn.State = ConnectionState.Closed Then
               baseConn.Open()
           End If
           ' Same conversion as in InsertInDB, so the result is True when a row was inserted. A
           ' database error throws instead of returning False.
           Return (oCmd.ExecuteNonQuery)
       Catch ex As Exception
           Throw ex
       Finally
           baseConn.Close()
       End Try
   End Function

End Class
