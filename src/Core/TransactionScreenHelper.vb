' Builds relative detail-page URLs for transaction tables by looking the table name up in a fixed
' table-to-folder map. A "History" suffix is ignored for the lookup but kept in the page name.
' Unknown names, matched case-sensitively, give an empty string.
Imports EnterpriseClient.Core.DB

Namespace Core
	Public Class TransactionScreenHelper

		Private Shared m_TransactionScreenMap(,) As String = {
			 {"InvoiceHeader", "EnterpriseASPAR/OrderProcessing"},
			 {"OrderHeader", "EnterpriseASPAR/OrderProcessing"},
			 {"PaymentsHeader", "EnterpriseASPAP/Payments"},
			 {"PurchaseHeader", "EnterpriseASPAP/Purchases"},
			 {"ReceiptsHeader", "EnterpriseASPAR/CashReceipts"}}

		Private Sub New()
		End Sub

		Public Shared Function GetTransactionScreenUrl(ByVal name As String) As String
			Dim key As String = name

			If key.EndsWith("History") Then
				' Length - 7 drops the seven-character "History". OrderHeaderHistory looks up
				' OrderHeader yet yields "../../<its folder>/OrderHeaderHistoryDetail.aspx".
				key = key.Substring(0, key.Length - 7)
			End If

			For i As Integer = 0 To m_TransactionScreenMap.GetLength(0) - 1
				If m_TransactionScreenMap(i, 0) = key Then
					Dim folder As String = m_TransactionScreenMap(i, 1)
					Return String.Format("../../{0}/{1}Detail.aspx", folder, name)
				End If
			Next

			Return ""
		End Function
	End Class
End Namespace
