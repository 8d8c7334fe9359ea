' Hosts a single-paragraph rich text box where each recipient is shown as a RecipientControl
' inline and mirrored as an object in the bound ItemsSource list. Typed text that ends in a
' semicolon becomes a new object of the list's generic element type and a matching control, while
' AddNewRecipient adds a control for an existing object. Deletions reach ItemsSource in two ways:
' through a control's delete button, or through Backspace and Delete. For those keys,
' PreviewKeyDown snapshots the controls in lOriginalRecipients, and the next TextChanged removes
' the objects whose controls are gone. ItemsSource, DisplayMember and ValueMember are used through
' late binding and reflection, so they need to be set before recipients are added.
Option Explicit On

Imports GalvoNix.InfraDataStructures
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Controls
Imports System.Windows.Documents

Public Partial Class RecipientBox
    Implements INotifyPropertyChanged

    ''' <summary>
    ''' Snapshot of the recipient controls present when Backspace or Delete went down; Nothing means
    ''' no deletion check is pending for the next text change.
    ''' </summary>
    Private lOriginalRecipients As List(Of RecipientControl)
    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Shared ReadOnly Property IsReadOnlyProperty() As DependencyProperty
        Get
            Return (RecipientBox._IsReadOnlyProperty)
        End Get
    End Property
    Private Shared _IsReadOnlyProperty As DependencyProperty = DependencyProperty.Register("IsReadOnly", GetType(Boolean), GetType(RecipientBox), New PropertyMetadata(Nothing))

    ''' <summary>
    ''' Like the other wrappers below, the setter raises PropertyChanged only when the property is
    ''' set from code through it; a binding or a direct SetValue on the dependency property bypasses
    ''' the setter, so no event is raised then.
    ''' </summary>
    Public Property IsReadOnly() As Boolean
        Get
            Return CType(GetValue(IsReadOnlyProperty), Boolean)
        End Get
        Set(ByVal value As Boolean)
            SetValue(IsReadOnlyProperty, value)

            NotifyPropertyChanged("IsReadOnly")
        End Set
    End Property

    Public Shared ReadOnly Property ItemsSourceProperty() As DependencyProperty
        Get
            Return (RecipientBox._ItemsSourceProperty)
        End Get
    End Property
    ''' <summary>
    ''' Declared as Object, but Add, Insert and Remove are called on it late-bound and its first
    ''' generic argument is taken as the element type, so it needs to be a generic list-like
    ''' collection.
    ''' </summary>
    Private Shared _ItemsSourceProperty As DependencyProperty = DependencyProperty.Register("ItemsSource", GetType(Object), GetType(RecipientBox), New PropertyMetadata(Nothing))

    Public Property ItemsSource() As Object
        Get
            Return (GetValue(ItemsSourceProperty))
        End Get
        Set(ByVal value As Object)
            SetValue(ItemsSourceProperty, value)

            NotifyPropertyChanged("ItemsSource")
        End Set
    End Property

    Public Shared ReadOnly Property DisplayMemberProperty() As DependencyProperty
        Get
            Return (RecipientBox._DisplayMemberProperty)
        End Get
    End Property
    ''' <summary>
    ''' Name of the element property whose value labels a chip; AddNewRecipient reads it by
    ''' reflection.
    ''' </summary>
    Private Shared _DisplayMemberProperty As DependencyProperty = DependencyProperty.Register("DisplayMember", GetType(String), GetType(RecipientBox), New PropertyMetadata(""))

    Public Property DisplayMember() As String
        Get
            Return CType(GetValue(DisplayMemberProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(DisplayMemberProperty, value)

            NotifyPropertyChanged("DisplayMember")
        End Set
    End Property

    Public Shared ReadOnly Property ValueMemberProperty() As DependencyProperty
        Get
            Return (RecipientBox._ValueMemberProperty)
        End Get
    End Property
    ''' <summary>
    ''' Name of the element property that holds the address; typed recipients are written into it
    ''' and chips read their label from it.
    ''' </summary>
    Private Shared _ValueMemberProperty As DependencyProperty = DependencyProperty.Register("ValueMember", GetType(String), GetType(RecipientBox), New PropertyMetadata(""))

    Public Property ValueMember() As String
        Get
            Return CType(GetValue(ValueMemberProperty), String)
        End Get
        Set(ByVal value As String)
            SetValue(ValueMemberProperty, value)

            NotifyPropertyChanged("ValueMember")
        End Set
    End Property

    Public Sub New()
        InitializeComponent()
        rtbTextBox.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto

        ' Attached here rather than with Handles so CheckForNewRecipients can detach and reattach
        ' itself while it rewrites the document.
        AddHandler rtbTextBox.TextChanged, AddressOf CheckForNewRecipients
    End Sub

    Public Sub NotifyPropertyChanged(ByVal PropertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(PropertyName))
    End Sub

    Private Sub rtbTextBox_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles rtbTextBox.PreviewKeyDown
        ' Acts only once the document has a first block, since that paragraph is the only one
        ' holding recipients.
        If rtbTextBox IsNot Nothing AndAlso rtbTextBox.Document IsNot Nothing AndAlso rtbTextBox.Document.Blocks IsNot Nothing AndAlso rtbTextBox.Document.Blocks.FirstBlock IsNot Nothing Then
            If e.Key = Key.Enter Then
                ' Swallowing Enter keeps every recipient in the single first paragraph that the
                ' rest of the class reads.
                e.Handled = True
            End If
            If e.Key = Key.Back Or e.Key = Key.Delete Then
                ' Records every control before the key deletes anything; CheckForNewRecipients
                ' compares this list with what remains after the edit.
                lOriginalRecipients = New List(Of RecipientControl)
                Dim oFirstBlock As Paragraph = CType(rtbTextBox.Document.Blocks.FirstBlock, Paragraph)
                For i As Integer = 0 To oFirstBlock.Inlines.Count - 1
                    Dim oNewTarget As Object = oFirstBlock.Inlines.ElementAt(i)
                    ' Non-Run inlines are read through late binding, and Child is taken from the
                    ' container that wraps each RecipientControl.
                    If Not TypeOf oNewTarget Is Run Then
                        If oNewTarget.Child IsNot Nothing AndAlso TypeOf oNewTarget.Child Is RecipientControl Then
                            lOriginalRecipients.Add(CType(oNewTarget.Child, RecipientControl))
                        End If
                    End If
                Next
            Else
                ' Any other key clears the snapshot, so the next text change is treated as typing.
                lOriginalRecipients = Nothing
            End If
        End If
    End Sub

    ''' <summary>
    ''' Replaces all content with one empty paragraph; ItemsSource is left unchanged.
    ''' </summary>
    Public Sub ClearRecipient()
        Dim oNewParagraph As Paragraph = New Paragraph
        rtbTextBox.Document.Blocks.Clear()
        rtbTextBox.Document.Blocks.Add(oNewParagraph)
    End Sub

    ''' <summary>
    ''' Adds a chip for an existing object; pass bAddToItemsSource as False when the object is
    ''' already in ItemsSource so it is not added a second time.
    ''' </summary>
    Public Sub AddNewRecipient(ByRef oNewObject As Object, Optional bAddToItemsSource As Boolean = True)
        If rtbTextBox IsNot Nothing AndAlso rtbTextBox.Document IsNot Nothing AndAlso rtbTextBox.Document.Blocks IsNot Nothing Then
            ' An empty document gets a paragraph first so the chip has a block to go into.
            If rtbTextBox.Document.Blocks.FirstBlock Is Nothing Then
                rtbTextBox.Document.Blocks.Add(New Paragraph())
            End If
            Dim oFirstBlock As Paragraph = CType(rtbTextBox.Document.Blocks.FirstBlock, Paragraph)

            Dim instance As Type = oNewObject.GetType()
            ' Both members are read by reflection; an unset or misspelled member name finds no
            ' property, and the GetValue call then fails.
            Dim sDisplayMember As String = CStr(instance.GetProperty(DisplayMember).GetValue(oNewObject))
            Dim sValueMember As String = CStr(instance.GetProperty(ValueMember).GetValue(oNewObject))

            If Not String.IsNullOrEmpty(sDisplayMember) And Not String.IsNullOrEmpty(sValueMember) Then 'isi kedua nya maka format nya akan displaymember<value member>
                sValueMember = sDisplayMember & " <" & sValueMember & ">"
            ElseIf Not String.IsNullOrEmpty(sDisplayMember) And String.IsNullOrEmpty(sValueMember) Then 'kalau hanya display member
                sValueMember = sDisplayMember
            End If

            If bAddToItemsSource Then
                ItemsSource.Add(oNewObject)
            End If

            ' With display Ann and value 0812 the chip reads Ann <0812>; an empty display leaves
            ' the raw value as the label.
            Dim oNewItem As RecipientControl = New RecipientControl(sValueMember)
            oNewItem.TargetObject = oNewObject

            AddHandler oNewItem.DeleteButtonPressed, AddressOf DeleteRecipient
            oFirstBlock.Inlines.Add(oNewItem)
            oFirstBlock.Inlines.Last.BaselineAlignment = BaselineAlignment.Top

            ' Moves the caret past the new chip; if that throws, the caret goes to the document
            ' end instead.
            Try
                rtbTextBox.CaretPosition = rtbTextBox.CaretPosition.GetNextInsertionPosition(LogicalDirection.Forward)
            Catch ex As Exception
                rtbTextBox.CaretPosition = rtbTextBox.CaretPosition.DocumentEnd
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Runs on every text change and does one of two jobs: after Backspace or Delete it reconciles
    ''' ItemsSource with the chips that remain, otherwise it turns each run ending in a semicolon
    ''' into a new recipient.
    ''' </summary>
    Private Sub CheckForNewRecipients(ByVal sender As Object, ByVal e As System.EventArgs)
        If rtbTextBox IsNot Nothing AndAlso rtbTextBox.Document IsNot Nothing AndAlso rtbTextBox.Document.Blocks IsNot Nothing AndAlso rtbTextBox.Document.Blocks.FirstBlock IsNot Nothing AndAlso TypeOf rtbTextBox.Document.Blocks.FirstBlock Is Paragraph Then
            Dim oFirstBlock As Paragraph = CType(rtbTextBox.Document.Blocks.FirstBlock, Paragraph)

            If lOriginalRecipients IsNot Nothing Then
                For i As Integer = 0 To oFirstBlock.Inlines.Count - 1
                    Dim oNewTarget As Object = oFirstBlock.Inlines.ElementAt(i)
                    If Not TypeOf oNewTarget Is Run Then
                        If oNewTarget.Child IsNot Nothing AndAlso TypeOf oNewTarget.Child Is RecipientControl Then
                            ' Crossing off every control still present leaves only the ones the
                            ' keystroke removed.
                            lOriginalRecipients.Remove(CType(oNewTarget.Child, RecipientControl))
                        End If
                    End If
                Next
                For Each oForRemove As RecipientControl In lOriginalRecipients
                    If oForRemove.TargetObject IsNot Nothing Then
                        ItemsSource.Remove(oForRemove.TargetObject)
                    End If
                Next

                lOriginalRecipients = Nothing
                ' Returns without scanning for typed text, so a semicolon entry is picked up only
                ' on a later change.
                Exit Sub
            End If

            ' Detached while inlines are moved so these edits do not re-enter this handler; it is
            ' reattached at the end.
            RemoveHandler rtbTextBox.TextChanged, AddressOf CheckForNewRecipients

            Dim lParkedInlines As List(Of Object) = New List(Of Object)
            ' Counts the non-Run inlines seen so far, so the new object goes into ItemsSource at
            ' its chip's position among the chips; for chip, chip, then a run with bob; the index
            ' is 2.
            Dim iInsertIndex As Integer = 0
            For i As Integer = 0 To oFirstBlock.Inlines.Count - 1
                Dim oNewTarget As Object = oFirstBlock.Inlines.ElementAt(i)
                If TypeOf oNewTarget Is Run Then
                    Dim sNewRecipientName As String = CType(oNewTarget, Run).Text.Trim

                    ' The trimmed text must be at least two characters long and end in a
                    ' semicolon, so a lone ";" is ignored while "a;" is accepted.
                    If Not String.IsNullOrEmpty(sNewRecipientName) AndAlso sNewRecipientName.Length > 1 AndAlso sNewRecipientName.Last = ";" Then
                        Dim oNewObjectType As Type = ItemsSource.GetType.GetGenericArguments(0)
                        ' The element type needs a public parameterless constructor for this call.
                        Dim oNewObject As Object = oNewObjectType.GetConstructor(Type.EmptyTypes).Invoke(Nothing)
                        ' The trimmed text, trailing semicolon included, is passed to
                        ' SharedProc.TryConvertToMobileNo, and its result is what ValueMember
                        ' receives.
                        sNewRecipientName = SharedProc.TryConvertToMobileNo(sNewRecipientName)
                        oNewObjectType.GetProperty(ValueMember).SetValue(oNewObject, sNewRecipientName)

                        ItemsSource.Insert(iInsertIndex, oNewObject)

                        ' The label is read back from the object, so it shows whatever the
                        ' property holds after being set.
                        Dim oNewItem As RecipientControl = New RecipientControl(CStr(oNewObjectType.GetProperty(ValueMember).GetValue(oNewObject)))
                        oNewItem.TargetObject = oNewObject

                        AddHandler oNewItem.DeleteButtonPressed, AddressOf DeleteRecipient
                        oFirstBlock.Inlines.Remove(oNewTarget)

                        ' Everything from position i on is parked, so the chip, appended at the
                        ' end, lands exactly where the run was; the parked inlines are then put
                        ' back after it.
                        While oFirstBlock.Inlines.Count > i
                            lParkedInlines.Add(oFirstBlock.Inlines.ElementAt(i))

                            oFirstBlock.Inlines.Remove(oFirstBlock.Inlines.ElementAt(i))
                        End While

                        oFirstBlock.Inlines.Add(oNewItem)
                        oFirstBlock.Inlines.Last.BaselineAlignment = BaselineAlignment.Top
                        ' GetNextInsertionPosition returns Nothing past the last position, so the
                        ' caret falls back to the document end.
                        Dim oNextPosition As TextPointer = rtbTextBox.CaretPosition.GetNextInsertionPosition(LogicalDirection.Forward)
                        If oNextPosition Is Nothing Then
                            oNextPosition = rtbTextBox.CaretPosition.DocumentEnd
                        End If
                        rtbTextBox.CaretPosition = oNextPosition

                        While lParkedInlines.Count > 0
                            oFirstBlock.Inlines.Add(lParkedInlines.First)
                            lParkedInlines.Remove(lParkedInlines.First)
                        End While
                    End If
                Else
                    iInsertIndex += 1
                End If
            Next

            AddHandler rtbTextBox.TextChanged, AddressOf CheckForNewRecipients
        End If
    End Sub

    ''' <summary>
    ''' Handles a chip's delete button: sender is the RecipientControl, and its late-bound Parent is
    ''' the inline container that holds it in the paragraph.
    ''' </summary>
    Private Sub DeleteRecipient(ByVal sender As Object, ByVal e As System.EventArgs)
        If rtbTextBox IsNot Nothing AndAlso rtbTextBox.Document IsNot Nothing AndAlso rtbTextBox.Document.Blocks IsNot Nothing AndAlso rtbTextBox.Document.Blocks.FirstBlock IsNot Nothing Then
            Dim oFirstBlock As Paragraph = CType(rtbTextBox.Document.Blocks.FirstBlock, Paragraph)

            For Each oInline As Inline In oFirstBlock.Inlines
                If oInline Is sender.Parent Then
                    Dim oTarget As RecipientControl = CType(sender.Parent.Child, RecipientControl)
                    ' The object leaves ItemsSource before its inline is removed, and the method
                    ' exits at once because the collection being enumerated has just changed.
                    ItemsSource.Remove(oTarget.TargetObject)

                    oFirstBlock.Inlines.Remove(sender.Parent)
                    Exit Sub
                End If
            Next
            ' Reached only when the sender's container was not found among the first paragraph's
            ' inlines.
            rtbTextBox.CaretPosition = rtbTextBox.CaretPosition.GetNextInsertionPosition(LogicalDirection.Backward)
        End If
    End Sub

    ''' <summary>
    ''' Overloads hides the inherited Focus and sends focus to the inner text box instead.
    ''' </summary>
    Public Overloads Sub Focus()
        rtbTextBox.Focus()
    End Sub

End Class
