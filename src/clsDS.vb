' Serves stored document elements to the dtSearch engine as a DataSource, one per GetNextDoc call,
' in the order AddElement appended them. A zero-based counter walks the 1-based Collection, and
' Rewind resets it for another pass. TerminateClass releases every element and the collection.
Option Strict Off
Option Explicit On

Imports dtSearch.Engine

Public Class clsDS
	Inherits DataSource
	
	
	
	Private mcolDSElements As Collection 'Holds DSElements
	Private mobjDSCurrent As clsDSElement 'Pointer to current DSElement
	Private mlngDSCurrent As Integer 'Pointer to current DSElement
	
	Public ReadOnly Property _
		StoreFields As List(Of String)
		'anything that needs to be stored is in the first DSElement of the DS
		Get
			' Read from the first element once and then cached, so an empty collection throws
			' here.
			If mStoreFields Is Nothing Then
                mStoreFields = mcolDSElements.Item(1).StoreFields
			End If
			Return mStoreFields
		End Get
	End Property
	
    Dim mStoreFields As List(Of String)

	Public Function ElmCount() As Integer
		ElmCount = mcolDSElements.Count
	End Function

	Public Sub AddElement(ByVal oDSElement As clsDSElement)
		mcolDSElements.Add(oDSElement)
	End Sub
	
	Public Function DocFieldList() As String
		Try
			' An empty collection makes Item(1) throw, which yields an empty string.
			DocFieldList = mcolDSElements.Item(1).DocFieldList
		Catch ex As Exception
			DocFieldList = ""
		End Try
	End Function
	Public Sub New()
		
		MyBase.New()
		
		mcolDSElements = New Collection
		
	End Sub
	
	Public Overrides Function GetNextDoc() As Boolean
		
		' With three elements, calls one to three return items 1 to 3, and the fourth returns
		' False until Rewind.
		If mlngDSCurrent < mcolDSElements.Count() Then
			
			mlngDSCurrent = mlngDSCurrent + 1
            mobjDSCurrent = mcolDSElements.Item(mlngDSCurrent)
			
            ' Lets pending window messages run between documents.
            System.Windows.Forms.Application.DoEvents()

            DocIsFile = mobjDSCurrent.DocIsFile()
            DocName = mobjDSCurrent.DocName
            DocText = mobjDSCurrent.DocText
            DocFields = mobjDSCurrent.DocFields()
            DocCreatedDate = mobjDSCurrent.DocCreatedDate
            DocModifiedDate = mobjDSCurrent.DocModifiedDate
            DocDisplayName = mobjDSCurrent.DocDisplayName
			
			GetNextDoc = True
			
		Else
			
			GetNextDoc = False
			
		End If
		
	End Function
	
	Public Overrides Function Rewind() As Boolean
		
		mlngDSCurrent = 0
		
		Rewind = True
		
	End Function
	
	
	Public Sub TerminateClass()
		
		If mcolDSElements Is Nothing Then
			Exit Sub
		End If
		
		' Always removes from the front, calling each element's TerminateClass before dropping it.
		Do While mcolDSElements.Count > 0
			mobjDSCurrent = mcolDSElements.Item(1)
			mobjDSCurrent.TerminateClass()
			mcolDSElements.Remove(1)
		Loop 
		mobjDSCurrent = Nothing
		mcolDSElements = Nothing
		
		GC.Collect()
		
	End Sub
	
End Class
