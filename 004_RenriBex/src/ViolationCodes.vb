''' <summary>
''' Holds one violation code: its code text, description, resolve action and CCR reference, with IDs
''' linking it to a group, category, letter template and charge type.
''' </summary>
Public Class ViolationCodes

	Public Property ViolationCodeID As Integer

	Public Property ViolationCodeGroupID As Integer

	Public Property Code As String

	Public Property ViolationCategoryID As Integer

	Public Property Description As String

	Public Property ResolveAction As String

	Public Property CCRReference As String

	Public Property LetterTemplateID As Integer

	Public Property letterTemplate As Letters

	Public Property ChargeTypeID As Integer

End Class
