Imports System.Data.SqlClient
Imports LibMessages.MessageTables
Imports LibDAABRemoting.DAAB
Imports System.Exception
Imports SolleTix.Galnelin.BusinessObjects
Partial Public Class clsDataLayer


#Region "Properties"
	''' <summary>
	''' Read and written straight through its backing field with no checks, so every later read
	''' returns whatever a caller last assigned.
	''' </summary>
	Public Property BillUnderReverseCal() As Boolean
		Get
			Return blnBillUnderReverseCal
		End Get
		Set(ByVal value As Boolean)
			blnBillUnderReverseCal = value
		End Set
	End Property
	''' <summary>
	''' Holds the flag exactly as assigned; nothing here derives it from Eligibility or any other
	''' property.
	''' </summary>
	Public Property EligibleForCredit() As Boolean
		Get
			Return blnEligibleForCredit
		End Get
		Set(ByVal value As Boolean)
			blnEligibleForCredit = value
		End Set
	End Property
	''' <summary>
	''' This is Nothing until assigned, so code using its string members must allow for that.
	''' </summary>
	Public Property Eligibility() As String
		Get
			Return strEligibility
		End Get
		Set(ByVal value As String)
			strEligibility = value
		End Set
	End Property
	''' <summary>
	''' Stored without trimming or validation, so an empty string or Nothing set here comes back
	''' unchanged from the getter.
	''' </summary>
	Public Property GSTCategory() As String
		Get
			Return strGSTCategory
		End Get
		Set(ByVal value As String)
			strGSTCategory = value
		End Set
	End Property

#End Region


End Class
