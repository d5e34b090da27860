Imports System.IO
Imports System.Data

Public Class frm_connector

#Region " Windows Form Designer generated code "

    ''' <summary>
    ''' The first command-line argument must parse to one of these values: 1 loads an XML file into
    ''' a table, 2 exports a table to XML and 3 drops tables. NONE is only the starting value set by
    ''' parse_args, because an argument of 4 falls to Case Else.
    ''' </summary>
    Private Enum CALL_MODE
        CHECK_TABLE_N_TRANSFER = 1
        CREATE_FINAL_XML_DATA = 2
        CLEAN_UP = 3
        NONE = 4
    End Enum

    ''' <summary>
    ''' parse_args fills this once from the command line and the Load handler reads it. Which fields
    ''' are set depends on cMode. args_okey becomes True only when every argument that mode needs
    ''' was present.
    ''' </summary>
    Private Structure PARAM_INFO
        Public cMode As CALL_MODE
        Public target_table_name As String
        Public table_schema_file As String
        Public table_data_file As String
        Public drop_tables() As String
        Public args_okey As Boolean
    End Structure

    ''' <summary>
    ''' This file is left in the install folder only after a mode 1 run; every other path deletes it
    ''' during cleanup.
    ''' </summary>
    Private Const RESULT_FILE As String = "op_result.xml"
    Dim pData As PARAM_INFO
    Private dt_result As DataTable = Nothing

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()
        'Add any initialization after the InitializeComponent() call

    End Sub

#End Region

    ''' <summary>
    ''' The form is never shown. It minimizes and hides itself, runs the one command given on the
    ''' command line, cleans up files and the connection, and then ends the process with End.
    ''' </summary>
    Private Sub frm_connector_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        On Error GoTo errHandler

        WindowState = FormWindowState.Minimized
        Me.Hide()

        parse_args()

        ' Files are deleted at the end unless a branch clears its flag. Mode 1 keeps the result
        ' file, mode 2 keeps the exported data file when it was written, and the schema file is
        ' deleted whenever one was given.
        Dim delete_data_file, delete_schema_file, delete_result_file As Boolean
        delete_data_file = True
        delete_schema_file = True
        delete_result_file = True

        ' Bad arguments jump to errHandler, which logs the message parse_args left in errvar and
        ' then falls into cleanup.
        If pData.args_okey = False Then
            GoTo errHandler
        End If

        If pData.args_okey Then

            'try connecting...
            Dim cn As INFO = modDAL.connect_to_mdb()
            ' A failed connection skips errHandler because its errors are logged here, with the
            ' provider method names gathered by connect_to_mdb.
            If cn.success = False Then
                writeLogEntry(cn.errMsg, True, cn.methodName, cn.errStack)
                GoTo cleanup
            End If

            Select Case pData.cMode

                Case CALL_MODE.CHECK_TABLE_N_TRANSFER
                    ' The schema file's text is run as the create statement only when the table
                    ' does not already exist.
                    check_or_create_table(pData.target_table_name, File.ReadAllText(pData.table_schema_file))
                    Dim res() As Object = AccessBulkCopy(convert_xml_to_datatable(pData.table_data_file))
                    ' When the insert fails, the whole target table is dropped, even if it existed
                    ' before this run.
                    If Not CBool(res(0)) = True Then
                        exec_query("drop table [" & pData.target_table_name & "]")
                    End If
                    ' The result XML holds a single row: for example, success True and
                    ' rows_effected 150 after 150 rows were inserted. Val turns the boxed count
                    ' into a number.
                    dt_result = New DataTable("connector_result")
                    addDataColumn(dt_result, "success", "System.Boolean")
                    addDataColumn(dt_result, "rows_effected", "System.Int32")
                    addDataRow(dt_result, New String() {"success", "rows_effected"}, New Object() {CBool(res(0)), Val(res(1))})
                    convert_datatable_to_xml(dt_result, Path.Combine(install_location, RESULT_FILE), False)
                    delete_result_file = False

                Case CALL_MODE.CREATE_FINAL_XML_DATA
                    ' If the read fails, dt is Nothing, and convert_datatable_to_xml logs and
                    ' returns "".
                    Dim dt As DataTable = read_query("select * from [" & pData.target_table_name & "]")
                    Dim xml_file As String = convert_datatable_to_xml(dt, pData.table_data_file, True)
                    'check if error message has been returned...
                    delete_data_file = xml_file = ""

                Case CALL_MODE.CLEAN_UP
                    release_connection(pData.drop_tables)

            End Select

            GoTo cleanup
        End If

errHandler:
        ' Err.Description is empty when control arrives from the bad-argument jump, so errvar
        ' keeps the text parse_args set, such as "Incorrect arguments specified...!".
        If Err.Description <> "" Then errvar = Err.Description

        If Err.GetException IsNot Nothing Then
            errstack = Err.GetException.StackTrace
        Else
            errstack = ""
        End If

        writeLogEntry(errvar, True, "XLS_Connector_Initialize", errstack)

cleanup:
        ' After a CLEAN_UP run, release_connection has already set the connection to Nothing, so
        ' this second call does nothing.
        release_connection()

        ' The .xsd beside the data file is removed as well, matching the schema file
        ' convert_datatable_to_xml writes in mode 2.
        If delete_data_file AndAlso pData.table_data_file <> "" Then
            File.Delete(pData.table_data_file)
            File.Delete(Path.ChangeExtension(pData.table_data_file, ".xsd"))
        End If

        If delete_result_file Then
            File.Delete(Path.Combine(install_location, RESULT_FILE))
        End If

        If delete_schema_file AndAlso pData.table_schema_file <> "" Then
            File.Delete(pData.table_schema_file)
        End If

        End

    End Sub

    ''' <summary>
    ''' Every field is reset first, so if parsing stops early, args_okey stays False and cleanup
    ''' sees empty paths.
    ''' </summary>
    Private Sub parse_args()

        On Error GoTo errHandler

        pData.cMode = CALL_MODE.NONE
        pData.drop_tables = Nothing
        pData.table_data_file = ""
        pData.table_schema_file = ""
        pData.target_table_name = ""
        pData.args_okey = False

        ' Element 0 is the program path, so a Length of 1 means no arguments were passed.
        Dim args() As String = Environment.GetCommandLineArgs()

        If args Is Nothing OrElse args.Length = 1 Then GoTo incorrect_args

        Dim skey As String = ""

        ' Val reads the leading number of the first argument. So "2" and "2x" both select
        ' CREATE_FINAL_XML_DATA, while a non-numeric value gives 0 and falls to Case Else.
        Select Case CInt(Val(args(1)))

            Case CALL_MODE.CHECK_TABLE_N_TRANSFER
                skey = get_param_value(args, 2)
                If skey <> "" Then pData.target_table_name = skey Else GoTo incorrect_args

                skey = get_param_value(args, 3)
                ' Mode 1 requires both the schema file and the data file to exist already. In mode
                ' 2, the path at index 3 is an output file and is not checked.
                If skey <> "" AndAlso File.Exists(skey) Then pData.table_schema_file = skey Else GoTo incorrect_args

                skey = get_param_value(args, 4)
                If skey <> "" AndAlso File.Exists(skey) Then pData.table_data_file = skey Else GoTo incorrect_args

                pData.cMode = CALL_MODE.CHECK_TABLE_N_TRANSFER

            Case CALL_MODE.CREATE_FINAL_XML_DATA
                skey = get_param_value(args, 2)
                If skey <> "" Then pData.target_table_name = skey Else GoTo incorrect_args

                skey = get_param_value(args, 3)
                If skey <> "" Then
                    pData.table_data_file = skey
                Else
                    GoTo incorrect_args
                End If

                pData.cMode = CALL_MODE.CREATE_FINAL_XML_DATA

            Case CALL_MODE.CLEAN_UP
                skey = get_param_value(args, 2)
                If skey <> "" Then
                    ' Names are split on commas without trimming. So "a,b" gives {"a","b"}, while
                    ' "a, b" gives a second name with a leading space.
                    pData.drop_tables = skey.Split(","c)
                Else
                    GoTo incorrect_args
                End If

                pData.cMode = CALL_MODE.CLEAN_UP

            Case Else
                GoTo incorrect_args

        End Select

        pData.args_okey = True
        Exit Sub

' After logging, control falls through into incorrect_args, so any error still leaves args_okey
' False.
errHandler:
        errvar = Err.Description

        If Err.GetException IsNot Nothing Then
            errstack = Err.GetException.StackTrace
        Else
            errstack = ""
        End If

        writeLogEntry(errvar, True, "parse_args", errstack)

incorrect_args:

        ' A message already set by the handler is kept; the generic text is supplied only when
        ' none exists.
        If errvar = "" Then errvar = "Incorrect arguments specified...!"

        pData.args_okey = False

    End Sub

    ''' <summary>
    ''' An index past the end raises an error that the handler turns into "", so a missing argument
    ''' reads the same as an empty one.
    ''' </summary>
    Private Function get_param_value(ByVal args() As String, ByVal value_from_index As Integer) As String

        On Error GoTo errHandler
        Return args(value_from_index)

errHandler:
        Return ""
    End Function

    ''' <summary>
    ''' This logs and returns Nothing when the file is missing, is not .xml, or cannot be read. Only
    ''' the first table produced by ReadXml is kept.
    ''' </summary>
    Private Function convert_xml_to_datatable(ByVal data_file As String) As DataTable

        On Error GoTo errHandler

        If File.Exists(data_file) = False Then
            Err.Description = "Data file not found."
            GoTo errHandler
        Else
            If getFileExtension(data_file).ToLower <> "xml" Then
                Err.Description = "Data file is in incorrect format. Must be xml document."
                GoTo errHandler
            Else
                Dim ds As DataSet = New DataSet("xml_data_set")
                ds.ReadXml(data_file)
                Dim dt As DataTable = ds.Tables(0).Copy
                ' The table is renamed to the target table because AccessBulkCopy builds its SQL
                ' from TableName.
                dt.TableName = pData.target_table_name
                'expect only one table...
                ds.Dispose()
                Return dt
            End If
        End If

errHandler:
        errvar = Err.Description
        If Err.GetException IsNot Nothing Then
            errstack = Err.GetException.StackTrace
        Else
            errstack = ""
        End If

        writeLogEntry(errvar, True, "convert_xml_to_datatable", errstack)

        Return Nothing

    End Function

    ''' <summary>
    ''' Returns the file name on success and "" on failure. A Nothing or empty table counts as a
    ''' failure. On failure, any file at the path is deleted, plus its .xsd when one was requested.
    ''' </summary>
    Private Function convert_datatable_to_xml(ByVal data As DataTable, ByVal data_file_name As String, _
                                       ByVal gen_schema_file As Boolean) As String

        On Error GoTo errHandler

        If data Is Nothing OrElse data.Rows.Count = 0 Then
            Err.Description = "No data generated."
            GoTo errHandler
        Else
            File.Delete(data_file_name)
            data.WriteXml(data_file_name)
            If gen_schema_file Then
                data.WriteXmlSchema(Path.ChangeExtension(data_file_name, ".xsd"))
            End If
            Return data_file_name
        End If

errHandler:
        errvar = Err.Description
        If Err.GetException IsNot Nothing Then
            errstack = Err.GetException.StackTrace
        Else
            errstack = ""
        End If

        writeLogEntry(errvar, True, "convert_datatable_to_xml", errstack)
        File.Delete(data_file_name)
        If gen_schema_file Then
            File.Delete(Path.ChangeExtension(data_file_name, ".xsd"))
        End If
        Return ""

    End Function

    ''' <summary>
    ''' Scans backwards for the last dot using 1-based Mid, so "a.b.xml" gives "xml". A name with no
    ''' dot is returned whole.
    ''' </summary>
    Private Function getFileExtension(ByVal filename As String) As String

        On Error GoTo errhandler

        Dim sPos As Integer = -1
        For iInd = filename.Length To 1 Step -1
            If Mid(filename, iInd, 1) = "." Then
                sPos = iInd
                Exit For
            End If
        Next

        If sPos = -1 Then Return filename

        Return Mid(filename, sPos + 1)

errhandler:
        Return ""

    End Function

End Class
