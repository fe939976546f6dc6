Partial Public Class Tenants
    ''' <summary>
    ''' Rent filters balances on rent alone; Total filters on the whole amount owed.
    ''' </summary>
    Public Enum BalanceFilterType
        Rent
        Total
    End Enum


#Region "TenantSummary Types"

    ''' <summary>
    ''' Members take implicit values 0, 1 and 2 in declaration order, so reordering them changes any
    ''' stored numeric status.
    ''' </summary>
    Public Enum TenantStatus
        'Tenants in the database could have this value, maybe Null instead of a value like Vacating... it should always be Past, Current, Future though.
        'That is, any rows created in TenantSummary views, should always be set to one of those three
        Past
        Current
        Future
    End Enum

    'This the Json Rent roll record property status ENUM values.
    'Regarding situation If we want to show several different Statuses we could map different statuses to one of the above 3, and keep those above 3
    'For example Deactivated and EOL can be mapped to Past,  ES can be mapped to CU etc

    '(Past, Current, Future) 

#End Region

End Class
