Public Class QBInvoice

#Region "Public Constants"
    ''' <summary>
    ''' Passing -1 as ClientID to GetInvoices means no client filter.
    ''' </summary>
    Public Const QBNullValue As Integer = -1
#End Region

#Region "Private Variables"
    Private _QBInvoiceID As Integer
    Private _ClientID As Integer
    Private _TransactionDate As Date
    Private _DueDate As Date
    Private _PONumber As String
    Private _TermID As Integer
    Private _Memo As String
    Private _QBInvoiceTemplateID As Integer
    Private _CreateDate As Date
    Private _UpdateDate As Date

#End Region

#Region "Public Properties"

    ''' <summary>
    ''' Set with System.Data.DbType SqlDbType [Int] 
    ''' </summary>
    Public Property QBInvoiceID As Integer
        Get
            Return _QBInvoiceID
        End Get
        Set(value As Integer)
            _QBInvoiceID = value
        End Set
    End Property

    ''' <summary>
    ''' Set with System.Data.DbType SqlDbType [Int] 
    ''' </summary>
    Public Property ClientID As Integer
        Get
            Return _ClientID
        End Get
        Set(value As Integer)
            _ClientID = value
        End Set
    End Property

    ''' <summary>
    ''' Set with System.Data.DbType SqlDbType [DATETIME] 
    ''' </summary>
    Public Property TransactionDate As Date
        Get
            Return _TransactionDate
        End Get
        Set(value As Date)
            _TransactionDate = value
        End Set
    End Property

    ''' <summary>
    ''' Set with System.Data.DbType SqlDbType [DATETIME] 
    ''' </summary>
    Public Property DueDate As Date
        Get
            Return _DueDate
        End Get
        Set(value As Date)
            _DueDate = value
        End Set
    End Property

    ''' <summary>
    ''' Set with System.Data.DbType SqlDbType [nvarchar] (50)
    ''' </summary>
    Public Property PONumber As String
        Get
            Return _PONumber
        End Get
        Set(value As String)
            _PONumber = value
        End Set
    End Property

    ''' <summary>
    ''' Set with System.Data.DbType SqlDbType [Int] 
    ''' </summary>
    Public Property TermID As Integer
        Get
            Return _TermID
        End Get
        Set(value As Integer)
            _TermID = value
        End Set
    End Property

    ''' <summary>
    ''' Set with System.Data.DbType SqlDbType [nvarchar] (200)
    ''' </summary>
    Public Property Memo As String
        Get
            Return _Memo
        End Get
        Set(value As String)
            _Memo = value
        End Set
    End Property

    ''' <summary>
    ''' Set with System.Data.DbType SqlDbType [Int] 
    ''' </summary>
    Public Property QBInvoiceTemplateID As Integer
        Get
            Return _QBInvoiceTemplateID
        End Get
        Set(value As Integer)
            _QBInvoiceTemplateID = value
        End Set
    End Property

    ''' <summary>
    ''' Set with System.Data.DbType SqlDbType [DATETIME] 
    ''' </summary>
    Public Property CreateDate As Date
        Get
            Return _CreateDate
        End Get
        Set(value As Date)
            _CreateDate = value
        End Set
    End Property

    ''' <summary>
    ''' Set with System.Data.DbType SqlDbType [DATETIME] 
    ''' </summary>
    Public Property UpdateDate As Date
        Get
            Return _UpdateDate
        End Get
        Set(value As Date)
            _UpdateDate = value
        End Set
    End Property

    Public Property DetailLines As New List(Of QBInvoiceDetail)

#End Region

#Region "Public Methods"
    Public Function Create(ConnectionString As String) As PFDataResponse
        Dim _Response As New PFDataResponse
        Dim _SQLStatement As String
        Dim _SQLHelper As SQLServerHelper
        Dim _ReturnTable As DataTable
        Dim _NewID As Integer

        ' An invoice needs at least one detail line. The check runs before any insert, so no
        ' header is written without lines.
        If DetailLines.Count <= 0 Then
            _Response.ReturnCode = -1
            _Response.ErrorMessage = "Must have at least one detail line in the QB Invoice."
            Return _Response
        End If

        ' Values are given by position with no column list, so their order must match the table's
        ' column order. The trailing NULL leaves the last column unset at creation. SELECT
        ' @@IDENTITY returns the new header ID in the same call.
        _SQLStatement = "insert into QBInvoice values (" & _
            ClientID.ToString & ", '" & _
            TransactionDate.ToString & "', '" & _
            DueDate.ToString & "', '" & _
            Replace(PONumber, "'", "''") & "', " & _
            TermID.ToString & ", '" & _
            Replace(Memo, "'", "''") & "', " & _
            QBInvoiceTemplateID.ToString & ", '" & _
            CreateDate.ToString & "', '" & _
            UpdateDate.ToString & "', NULL ) SELECT @@IDENTITY "

        _SQLHelper = New SQLServerHelper

        _ReturnTable = _SQLHelper.GetDataTable(ConnectionString, _SQLStatement)

        ' A non-numeric first cell returns -2, and no detail lines are written.
        If IsNumeric(_ReturnTable(0)(0)) Then
            _NewID = Int(_ReturnTable(0)(0))
        Else
            _Response.ReturnCode = -2
            _Response.ErrorMessage = "Could not create invoice header."
            Return _Response
        End If

        ' Now write the detail.

        For Each _DetailLine As QBInvoiceDetail In DetailLines
            ' Each line is its own statement tied to the new header ID. If one fails, the header
            ' and earlier lines stay written. Lines reuse the header's CreateDate and UpdateDate.
            _SQLStatement = "insert into QBInvoiceDetail values (" & _
                _NewID.ToString & ", " & _
                _DetailLine.ItemID.ToString & ", " & _
                _DetailLine.Units.ToString & ", '" & _
                Replace(_DetailLine.Description, "'", "''") & "', " & _
                _DetailLine.Rate.ToString & ", '" & _
                CreateDate.ToString & "', '" & _
                UpdateDate.ToString & "') "

            _SQLHelper.ExecuteSQLStatement(ConnectionString, _SQLStatement)
        Next

        _Response.ReturnCode = 0
        ' Callers read the new invoice ID from ReturnDataAsInteger.
        _Response.ReturnDataAsInteger = _NewID
        Return _Response
    End Function

    ''' <summary>
    ''' The default of #12:00:00 AM# means no date bound on that side. NotSentToQBOnly defaults to
    ''' True, so only unexported invoices are listed.
    ''' </summary>
    Public Function GetInvoices(ConnectionString As String,
                                Optional ClientID As Integer = QBNullValue,
                                Optional NotSentToQBOnly As Boolean = True,
                                Optional FromDate As Date = #12:00:00 AM#,
                                Optional ToDate As Date = #12:00:00 AM#) As DataTable
        Dim _SQLHelper As New SQLServerHelper
        Dim _SQLStatement As String
        Dim _InvoiceTable As DataTable

        ' The inner join to QBInvoiceDetail drops invoices with no lines. Amount is Sum(Units *
        ' Rate); for example, 2 units at 50 plus 1 unit at 25 gives 125. WHERE 1 = 1 lets every
        ' filter start with AND.
        _SQLStatement = "Select CO.CompanyID, CO.CompanyName, I.QBInvoiceID, I.ClientID, I.PONumber, " & _
                    "I.TransactionDate, I.DueDate, I.CreateDate, I.UpdateDate, I.TermID, " & _
                    "I.QBInvoiceTemplateID, I.CreateDateInQB, Sum(ID.Units * ID.Rate) as Amount, I.Memo " & _
                    "From QBInvoice I inner join QBInvoiceDetail ID on ID.QBInvoiceID = I.QBInvoiceID " & _
                    "inner Join Client CL on I.ClientID = CL.ClientID " & _
                    "inner Join Company CO on CO.CompanyID = CL.CompanyID " & _
                    "WHERE 1 = 1 "
        If NotSentToQBOnly Then
            _SQLStatement &= "AND I.CreateDateInQB IS NULL "
        End If

        If ClientID <> QBNullValue Then
            _SQLStatement &= "AND I.ClientID = " & ClientID.ToString & " "
        End If

        If FromDate <> #12:00:00 AM# Then
            _SQLStatement &= "AND I.TransactionDate >= '" & FromDate.ToString("yyyy-MM-dd") & "' "
        End If

        If ToDate <> #12:00:00 AM# Then
            ' ToDate is cut to its date at midnight, so invoices dated that day with a later time
            ' of day fall outside the range.
            _SQLStatement &= "AND I.TransactionDate <= '" & ToDate.ToString("yyyy-MM-dd") & "' "
        End If

        ' Every selected column that is not aggregated must be listed here, or the Sum query
        ' fails.
        _SQLStatement &= "Group by CO.CompanyID, CO.CompanyName, I.QBInvoiceID, I.ClientID, I.PONumber, " & _
            "I.TransactionDate, I.DueDate, I.CreateDate, I.UpdateDate, I.TermID, " & _
            "I.QBInvoiceTemplateID, I.CreateDateInQB, I.Memo " & _
            "Order by I.TransactionDate "
        _InvoiceTable = _SQLHelper.GetDataTable(ConnectionString, _SQLStatement)

        Return _InvoiceTable
    End Function

    Public Function MarkAsProcessed(ConnectionString As String, QBInvoiceID As Integer) As PFDataResponse
        Dim _SQLHelper As New SQLServerHelper
        Dim _SQLStatement As String
        Dim _Response As New PFDataResponse

        ' Setting CreateDateInQB is what removes the invoice from GetInvoices' default listing.
        ' Calling this again overwrites the date.
        _SQLStatement = "Update QBInvoice Set CreateDateInQB = '" & Date.Now.ToString & "' Where QBInvoiceID = " & QBInvoiceID.ToString

        Try
            _SQLHelper.ExecuteSQLStatement(ConnectionString, _SQLStatement)
            _Response.ReturnCode = 0
            _Response.ErrorMessage = String.Empty
        Catch ex As Exception
            ' Failures come back in the response with the exception's HResult as ReturnCode
            ' instead of being thrown.
            _Response.ReturnCode = ex.HResult
            _Response.ErrorMessage = ex.Message
        End Try

        Return _Response
    End Function

#End Region

End Class
