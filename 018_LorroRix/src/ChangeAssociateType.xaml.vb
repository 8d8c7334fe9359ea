Imports System.Collections.Generic
Imports System.Windows

''' <summary>
''' Lets the user change the associate type of a suggested case associate before it is added.
''' OK writes the chosen type's code into oSug.Type; Cancel leaves it as it was.
''' </summary>
Public Class ChangeAssociateType

  Public Property oTypes As List(Of AssociateType)
  Public Property oSug As CaseAssociateSuggestion

  Public Sub New(sAssociateLabel As String)
    InitializeComponent()
    Me.Title = "Change " & sAssociateLabel & " Type"
  End Sub

  Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
    cmbTypes.ItemsSource = oTypes
    If oSug Is Nothing Then Return
    tbName.Text = oSug.Name
    If oTypes Is Nothing Then Return
    For Each oType As AssociateType In oTypes
      If String.Equals(oType.TypeCode, oSug.Type, StringComparison.OrdinalIgnoreCase) Then
        cmbTypes.SelectedItem = oType
        Exit For
      End If
    Next
  End Sub

  Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs)
    Dim oType As AssociateType = TryCast(cmbTypes.SelectedItem, AssociateType)
    If oType IsNot Nothing AndAlso oSug IsNot Nothing Then
      oSug.Type = oType.TypeCode
    End If
    Me.Close()
  End Sub

End Class
