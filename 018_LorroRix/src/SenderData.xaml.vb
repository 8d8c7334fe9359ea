' Holds an email address together with the associate suggestions and names found for it, and turns
' that state into WPF Visibility values. CanAdd is Visible when oSuggestions holds at least one
' entry. CanNew is Visible only when AllowNewAssociate is set and the list is missing or empty, so
' the two are never Visible together. CanAddClientContact mirrors a global flag.
Imports System.Collections.Generic
Public Class SuspiciousEmailAddress
#Region "Class Level Variables"
  Private msAddress As String
#End Region

#Region "Public Properties"

  Public oSuggestions As List(Of CaseAssociateSuggestion)
  Public Enum LinkedToCaseTypes
    NotLinkedToCase
    LinkedToCase
    All
  End Enum
  Public Enum PreferredSortOrder
    Ascending
    Descending
  End Enum

  Public AssociateNames As List(Of AssociateName)
  Public AllowNewAssociate As Boolean
  Public ReadOnly Property CanAddClientContact() As Windows.Visibility
    Get
      ' Reads the global flag on every get, so its result follows the current value of
      ' Globals.CanAddClientContact.
      If Globals.CanAddClientContact Then
        Return Windows.Visibility.Visible
      Else
        Return Windows.Visibility.Collapsed
      End If
    End Get
  End Property
  Public ReadOnly Property CanAdd() As Windows.Visibility
    Get
      ' The Nothing check comes before Count, so an unset list is treated like an empty one
      ' instead of throwing.
      If oSuggestions Is Nothing Then Return Windows.Visibility.Collapsed
      If oSuggestions.Count = 0 Then Return Windows.Visibility.Collapsed
      Return Windows.Visibility.Visible
    End Get
  End Property

  Public ReadOnly Property CanNew() As Windows.Visibility
    Get
      If AllowNewAssociate = False Then Return Windows.Visibility.Collapsed
      If oSuggestions Is Nothing Then Return Windows.Visibility.Visible
      If oSuggestions.Count = 0 Then Return Windows.Visibility.Visible
      Return Windows.Visibility.Collapsed
    End Get
  End Property

  Public Property Address() As String
    Get
      Return msAddress
    End Get
    Set(ByVal value As String)
      msAddress = value
    End Set
  End Property

#End Region


End Class
