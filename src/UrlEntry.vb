' Holds one URL record with text fields, two missing flags, an id, UTC timestamps and a note kept
' as a private UTF-8 byte array. Text and flag setters go through SetField, which raises
' PropertyChanged only when the stored value really changes; Scope and Category also announce
' CategoryDisplay. Note bytes go in and out only as copies made by CloneBytes, and
' ReplaceSensitiveBytes zeroes the old buffer before swapping in a new copy. ClearAllData and
' CreateCopy build on these same helpers.
Option Strict On
Option Explicit On

Imports System.ComponentModel
Imports System.Runtime.CompilerServices
Imports System.Security.Cryptography
Imports System.Text

Public Class UrlEntry
    Implements INotifyPropertyChanged

    Private _title As String = String.Empty
    Private _areaId As String = String.Empty
    Private _scope As String = String.Empty
    Private _categoryId As String = String.Empty
    Private _category As String = String.Empty
    Private _isAreaMissing As Boolean
    Private _isCategoryMissing As Boolean
    Private _url As String = String.Empty
    Private _noteUtf8() As Byte = Array.Empty(Of Byte)
    ''' <summary>
    ''' Each new instance gets a fresh id and current UTC times; CreateCopy overwrites them
    ''' afterwards.
    ''' </summary>
    Private _Id As Guid = Guid.NewGuid()
    Private _CreatedAtUtc As Date = Date.UtcNow()
    Private _UpdatedAtUtc As Date = Date.UtcNow()

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    ''' <summary>
    ''' Id and both timestamp setters assign directly and raise no PropertyChanged, unlike the text
    ''' and flag properties.
    ''' </summary>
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
            _UpdatedAtUtc = value
        End Set
    End Property

    Public Property Title As String
        Get
            Return _title
        End Get
        Set(value As String)
            ' Nothing is stored as an empty string, so getters never return Nothing.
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
            ' SetField returns True only on a real change, so CategoryDisplay is announced only
            ' then.
            If SetField(_scope, If(value, String.Empty)) Then
                OnPropertyChanged(NameOf(CategoryDisplay))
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

    Public Property Url As String
        Get
            Return _url
        End Get
        Set(value As String)
            SetField(_url, If(value, String.Empty))
        End Set
    End Property

    Public ReadOnly Property CategoryDisplay As String
        Get
            ' An empty or whitespace-only category shows the placeholder, e.g. Category "  "
            ' displays "Ohne Kategorie".
            Return If(String.IsNullOrWhiteSpace(Category), "Ohne Kategorie", Category)
        End Get
    End Property

    Public Function GetNoteBytesCopy() As Byte()
        Return CloneBytes(_noteUtf8)
    End Function

    Public Function GetNoteText() As String
        If _noteUtf8 Is Nothing OrElse _noteUtf8.Length = 0 Then
            Return String.Empty
        End If

        Return Encoding.UTF8.GetString(_noteUtf8)
    End Function

    Public Sub SetNoteText(value As String)
        ' Encoded bytes are copied into the note buffer, then this temporary array is zeroed so no
        ' second plaintext copy remains in it.
        Dim utf8Bytes() As Byte = Encoding.UTF8.GetBytes(If(value, String.Empty))
        ReplaceSensitiveBytes(_noteUtf8, utf8Bytes)
        CryptographicOperations.ZeroMemory(utf8Bytes)
    End Sub

    Public Sub SetNoteBytes(value() As Byte)
        ' The entry stores its own copy, so later writes to the caller's array do not change the
        ' note.
        ReplaceSensitiveBytes(_noteUtf8, value)
    End Sub

    Public Sub ClearAllData()
        ' Sensible Rohbytes zuerst überschreiben und danach
        ' von einem leeren Zustand ausgehend neu aufbauen.
        If _noteUtf8 IsNot Nothing Then
            ' Zeroes the buffer in place before the reference is dropped.
            CryptographicOperations.ZeroMemory(_noteUtf8)
        End If

        _noteUtf8 = Array.Empty(Of Byte)()
        ' Going through the setters raises PropertyChanged for each field that changes; the
        ' missing flags, Id and timestamps keep their values.
        Url = String.Empty
        Title = String.Empty
        Scope = String.Empty
        Category = String.Empty
        AreaId = String.Empty
        CategoryId = String.Empty
    End Sub

    Public Function CreateCopy() As UrlEntry
        ' The initializer runs after the constructor, so the copy's new Id and timestamps are
        ' replaced and both entries share one Id.
        Dim copy As New UrlEntry With {
            .Id = Id,
            .Title = Title,
            .Url = Url,
            .AreaId = AreaId,
            .Scope = Scope,
            .CategoryId = CategoryId,
            .Category = Category,
            .IsAreaMissing = IsAreaMissing,
            .IsCategoryMissing = IsCategoryMissing,
            .CreatedAtUtc = CreatedAtUtc,
            .UpdatedAtUtc = UpdatedAtUtc
        }

        ' The note is cloned, so clearing one entry does not zero the other's bytes.
        copy.SetNoteBytes(_noteUtf8)

        Return copy
    End Function

    Private Sub OnPropertyChanged(<CallerMemberName> Optional propertyName As String = Nothing)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Private Function SetField(Of T)(ByRef field As T, value As T, <CallerMemberName> Optional propertyName As String = Nothing) As Boolean
        ' For strings the default comparer is case-sensitive, so "A" to "a" counts as a change.
        If EqualityComparer(Of T).Default.Equals(field, value) Then
            Return False
        End If

        field = value
        ' propertyName is filled by CallerMemberName with the calling property's name, e.g.
        ' "Title".
        OnPropertyChanged(propertyName)
        Return True
    End Function

    Friend Shared Sub ReplaceSensitiveBytes(ByRef target() As Byte, value() As Byte)
        If target IsNot Nothing Then
            CryptographicOperations.ZeroMemory(target)
        End If

        ' CloneBytes never returns Nothing, so the target ends up as a copy or the shared empty
        ' array.
        target = CloneBytes(value)
    End Sub

    Friend Shared Function CloneBytes(value() As Byte) As Byte()
        If value Is Nothing OrElse value.Length = 0 Then
            Return Array.Empty(Of Byte)()
        End If

        ' VB declares arrays by upper bound, so Length - 1 gives exactly Length elements; 5 bytes
        ' give clone(4).
        Dim clone(value.Length - 1) As Byte
        Buffer.BlockCopy(value, 0, clone, 0, value.Length)
        Return clone
    End Function

End Class
