Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text

''' <summary>
''' A bindable note whose content bytes are wiped whenever they are replaced or cleared.
''' </summary>
Public Class NotesEntry
    Implements INotifyPropertyChanged

    Private _title As String = String.Empty
    Private _areaId As String = String.Empty
    Private _scope As String = String.Empty
    Private _categoryId As String = String.Empty
    Private _category As String = String.Empty
    Private _isAreaMissing As Boolean
    Private _isCategoryMissing As Boolean
    Private _contentUtf8() As Byte = Array.Empty(Of Byte)
    Private _Id As Guid = Guid.NewGuid()
    Private _CreatedAtUtc As Date = Date.UtcNow()
    Private _UpdatedAtUtc As Date = Date.UtcNow()

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public Property Id As Guid
        Get
            Return _Id
        End Get
        Set(value As Guid)
            _Id = value
        End Set
    End Property

    Public Property CreatedAtUtc As DateTime
        Get
            Return _CreatedAtUtc
        End Get
        Set(value As DateTime)
            _CreatedAtUtc = value
        End Set
    End Property

    Public Property UpdatedAtUtc As DateTime
        Get
            Return _UpdatedAtUtc
        End Get
        Set(value As DateTime)
            If SetField(_UpdatedAtUtc, value) Then
                OnPropertyChanged(NameOf(UpdatedDisplay))
            End If
        End Set
    End Property

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so the getter never returns Nothing.
            SetField(_title, If(value, String.Empty))
        End Set
    End Property

    Public Property AreaId As String
        Get
            Return _areaId
        End Get
        Set(value As String)
            SetField(_areaId, If(value, String.Empty))
        End Set
    End Property

    Public Property Scope As String
        Get
            Return _scope
        End Get
        Set(value As String)
            If SetField(_scope, If(value, String.Empty)) Then
                OnPropertyChanged(NameOf(CategoryDisplay))
                OnPropertyChanged(NameOf(Metadata))
            End If
        End Set
    End Property

    Public Property CategoryId As String
        Get
            Return _categoryId
        End Get
        Set(value As String)
            SetField(_categoryId, If(value, String.Empty))
        End Set
    End Property

    Public Property Category As String
        Get
            Return _category
        End Get
        Set(value As String)
            If SetField(_category, If(value, String.Empty)) Then
                OnPropertyChanged(NameOf(CategoryDisplay))
                OnPropertyChanged(NameOf(Metadata))
            End If
        End Set
    End Property

    Public Property IsAreaMissing As Boolean
        Get
            Return _isAreaMissing
        End Get
        Set(value As Boolean)
            SetField(_isAreaMissing, value)
        End Set
    End Property

    Public Property IsCategoryMissing As Boolean
        Get
            Return _isCategoryMissing
        End Get
        Set(value As Boolean)
            SetField(_isCategoryMissing, value)
        End Set
    End Property

    Public ReadOnly Property CategoryDisplay As String
        Get
            ' A blank or whitespace-only category shows the fallback label.
            Return If(String.IsNullOrWhiteSpace(Category), "Ohne Kategorie", Category)
        End Get
    End Property

    ''' <summary>
    ''' Area and category as the list shows them under the title.
    ''' </summary>
    Public ReadOnly Property Metadata As String
        Get
            Dim areaName = If(String.IsNullOrWhiteSpace(Scope), "Nicht zugeordnet", Scope)
            Return areaName & " · " & CategoryDisplay
        End Get
    End Property

    ''' <summary>
    ''' The first line of the content, shortened for the list.
    ''' </summary>
    Public ReadOnly Property Preview As String
        Get
            Dim text = GetContentText().Trim()
            Dim lineEnd = text.IndexOfAny({ControlChars.Cr, ControlChars.Lf})
            If lineEnd >= 0 Then text = text.Substring(0, lineEnd)
            Return If(text.Length > 80, text.Substring(0, 80) & "…", text)
        End Get
    End Property

    Public ReadOnly Property UpdatedDisplay As String
        Get
            Return "Geändert: " & UpdatedAtUtc.ToLocalTime().ToString("g", Globalization.CultureInfo.CurrentCulture)
        End Get
    End Property

    ''' <summary>
    ''' The caller gets its own array. An empty content comes back as a shared zero-length array.
    ''' </summary>
    Public Function GetContentBytesCopy() As Byte()
        Return UrlEntry.CloneBytes(_contentUtf8)
    End Function

    Public Function GetContentText() As String
        If _contentUtf8 Is Nothing OrElse _contentUtf8.Length = 0 Then
            Return String.Empty
        End If

        ' Bytes set through SetContentBytes need not be valid UTF-8. Invalid sequences decode to
        ' replacement characters.
        Return Encoding.UTF8.GetString(_contentUtf8)
    End Function

    Public Sub SetContentText(value As String)
        Dim utf8Bytes() As Byte = Encoding.UTF8.GetBytes(If(value, String.Empty))
        UrlEntry.ReplaceSensitiveBytes(_contentUtf8, utf8Bytes)
        OnPropertyChanged(NameOf(Preview))
        ' The stored content is a clone, so this temporary encoding can be wiped at once.
        CryptographicOperations.ZeroMemory(utf8Bytes)
    End Sub

    Public Sub SetContentBytes(value() As Byte)
        UrlEntry.ReplaceSensitiveBytes(_contentUtf8, value)
        OnPropertyChanged(NameOf(Preview))
    End Sub

    Public Sub ClearAllData()
        ' Sensible Rohbytes zuerst überschreiben und danach
        ' von einem leeren Zustand ausgehend neu aufbauen.
        If _contentUtf8 IsNot Nothing Then
            CryptographicOperations.ZeroMemory(_contentUtf8)
        End If

        ' The missing-flags, Id and timestamps are left as they were.
        _contentUtf8 = Array.Empty(Of Byte)()
        ' Each setter raises PropertyChanged only if the value was not already empty.
        Title = String.Empty
        Scope = String.Empty
        Category = String.Empty
        AreaId = String.Empty
        CategoryId = String.Empty
    End Sub

    Public Function CreateCopy() As NotesEntry
        ' The copy keeps the same Id and timestamps. The setters raise events on the new
        ' object before anyone can subscribe.
        Dim copy As New NotesEntry With {
            .Id = Id,
            .Title = Title,
            .AreaId = AreaId,
            .Scope = Scope,
            .CategoryId = CategoryId,
            .Category = Category,
            .IsAreaMissing = IsAreaMissing,
            .IsCategoryMissing = IsCategoryMissing,
            .CreatedAtUtc = CreatedAtUtc,
            .UpdatedAtUtc = UpdatedAtUtc
        }

        ' The content is copied as its own array, so wiping or replacing it in one entry leaves
        ' the other untouched.
        copy.SetContentBytes(_contentUtf8)

        Return copy
    End Function

    Private Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private Function SetField(Of T)(ByRef field As T, value As T, <CallerMemberName> Optional propertyName As String = Nothing) As Boolean
        ' Strings compare by ordinal value, so an equal assignment raises no event.
        If EqualityComparer(Of T).Default.Equals(field, value) Then
            Return False
        End If

        field = value
        OnPropertyChanged(propertyName)
        Return True
    End Function

End Class
