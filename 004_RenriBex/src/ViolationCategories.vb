' Fetches violation categories from the Rent Manager API's search endpoint and returns them as a
' DataTable sorted by name. The class is both the record shape that each returned item is read
' into and the host of the query method, while the nested parameter class carries the optional
' filters. GetViolationCategories builds a semicolon-separated filter expression and posts it
' through RentManagerAPIHelper. It then copies each returned item into a row and sorts the rows.
Imports Alvinex.Shared
Imports RestSharp

Public Class ViolationCategories

	Public Property ViolationCategoryID As Integer
	Public Property Name As String
	Public Property Description As String
	Public Property IsActive As Boolean
	''' <summary>
	''' Either filter can be left out: an ID list that is Nothing or empty, or an IsActive of
	''' Nothing, adds no condition.
	''' </summary>
	Public Class GetViolationCategoriesParms
		Public Property ViolationCategoryIDs As List(Of Integer)
		Public Property IsActive As Boolean?
	End Class

	''' <summary>
	''' Parms must not be Nothing, because its members are read without a check.
	''' </summary>
	Public Function GetViolationCategories(RestURL As String, APIToken As String, Parms As GetViolationCategoriesParms) As DataTable
		Dim FilterStr = String.Empty

		If Parms.ViolationCategoryIDs IsNot Nothing AndAlso Parms.ViolationCategoryIDs.Count > 0 Then
			FilterStr = String.Format("ViolationCategoryID,in,({0});", String.Join(",", Parms.ViolationCategoryIDs.Select(Function(x) x.ToString()).ToArray))
		End If

		Dim IsActive = String.Empty
		If IsNothing(Parms.IsActive) = False Then
			IsActive = String.Format("IsActive,eq,{0};", Parms.IsActive.ToString())
		End If

		' For IDs {3,7} and IsActive True, this gives
		' "ViolationCategoryID,in,(3,7);IsActive,eq,True". With no filters, it gives an empty
		' string.
		Dim FullFilterStr = (FilterStr + IsActive).TrimEnd(";"c)
		Dim SelectedFields = "ViolationCategoryID,Name,Description,IsActive,".TrimEnd(","c)
		Dim Embeds = String.Empty
		Dim RelativeURL = "/ViolationCategories/Search"

		Dim GetOptions As New RentManagerAPIHelper.GetOptionsModel
		GetOptions.Embeds = Embeds
		GetOptions.FilterExpression = FullFilterStr
		GetOptions.Fields = SelectedFields
		GetOptions.PageNumber = -1
		GetOptions.PageSize = -1

		Dim RMAPIHelper As New RentManagerAPIHelper
		Dim ResponseData = RMAPIHelper.PostRentManagerData(Of ViolationCategories)(RestURL, APIToken, RelativeURL, GetOptions)

		Dim dtResult = New DataTable
		dtResult.Columns.Add("ViolationCategoryID", Type.GetType("System.Int32"))
		' Name is stored under this column name, and the final sort uses it.
		dtResult.Columns.Add("ViolationCategoryName", Type.GetType("System.String"))
		dtResult.Columns.Add("Description", Type.GetType("System.String"))
		dtResult.Columns.Add("IsActive", Type.GetType("System.Boolean"))
		Dim drNew As DataRow

		' When no list comes back, the method returns the empty table with its columns still
		' defined.
		If ResponseData.ValueList IsNot Nothing Then
			For Each ViolationCategory In ResponseData.ValueList
				drNew = dtResult.NewRow()
				drNew("ViolationCategoryID") = ViolationCategory.ViolationCategoryID
				drNew("ViolationCategoryName") = ViolationCategory.Name
				drNew("Description") = ViolationCategory.Description
				drNew("IsActive") = ViolationCategory.IsActive

				dtResult.Rows.Add(drNew)
			Next
		End If

		' The rows are sorted ascending by name into a new table.
		dtResult = (New DataView(dtResult) With {.Sort = "ViolationCategoryName "}).ToTable()

		Return dtResult
	End Function

End Class
