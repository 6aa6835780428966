' Defines two display items, one for vault areas and one for vault categories. Each holds an id, a
' name, an active flag, a sort order, UTC timestamps and a usage count, and offers German text for
' the count and the active state. ToDefinition copies each item into the matching Heimdall model
' definition, leaving UsageCount behind. The category item also carries an AreaId.
Imports System.Data.SqlClient
Imports System.Reflection.Emit
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports System.Windows.Media.Effects
Imports System.Windows.Threading
Imports WPFLernenUI.Heimdall.Models


''' <summary>
''' String properties default to empty, so reads and ToDefinition get an empty string rather than
''' Nothing unless code assigns Nothing.
''' </summary>
Public Class VaultAreaManagerItem

    Public Property Id As String = String.Empty
    Public Property Name As String = String.Empty
    Public Property IsActive As Boolean = True
    Public Property SortOrder As Integer
    Public Property CreatedAtUtc As DateTime
    Public Property UpdatedAtUtc As DateTime
    Public Property UsageCount As Integer

    ''' <summary>
    ''' Only a count of exactly 1 uses the singular, so 1 gives "1 Eintrag", while 0 gives "0
    ''' Einträge" and 5 gives "5 Einträge".
    ''' </summary>
    Public ReadOnly Property UsageText As String
        Get
            Return If(UsageCount = 1, "1 Eintrag", UsageCount.ToString() & " Einträge")
        End Get
    End Property

    Public ReadOnly Property StateText As String
        Get
            Return If(IsActive, "Aktiv", "Inaktiv")
        End Get
    End Property

    ''' <summary>
    ''' Builds a new definition from the stored fields; UsageCount and the two text properties are
    ''' not copied.
    ''' </summary>
    Public Function ToDefinition() As WPFLernenUI.Heimdall.Models.VaultAreaDefinition
        Return New WPFLernenUI.Heimdall.Models.VaultAreaDefinition() With {
            .Id = Id,
            .Name = Name,
            .IsActive = IsActive,
            .SortOrder = SortOrder,
            .CreatedAtUtc = CreatedAtUtc,
            .UpdatedAtUtc = UpdatedAtUtc
        }
    End Function

End Class

''' <summary>
''' Same layout and display rules as the area item, plus AreaId.
''' </summary>
Public Class VaultCategoryManagerItem

    Public Property Id As String = String.Empty
    Public Property AreaId As String = String.Empty
    Public Property Name As String = String.Empty
    Public Property IsActive As Boolean = True
    Public Property SortOrder As Integer
    Public Property CreatedAtUtc As DateTime
    Public Property UpdatedAtUtc As DateTime
    Public Property UsageCount As Integer

    Public ReadOnly Property UsageText As String
        Get
            Return If(UsageCount = 1, "1 Eintrag", UsageCount.ToString() & " Einträge")
        End Get
    End Property

    Public ReadOnly Property StateText As String
        Get
            Return If(IsActive, "Aktiv", "Inaktiv")
        End Get
    End Property

    ''' <summary>
    ''' Copies AreaId along with the shared fields; UsageCount is again left out.
    ''' </summary>
    Public Function ToDefinition() As WPFLernenUI.Heimdall.Models.VaultCategoryDefinition
        Return New WPFLernenUI.Heimdall.Models.VaultCategoryDefinition() With {
            .Id = Id,
            .AreaId = AreaId,
            .Name = Name,
            .IsActive = IsActive,
            .SortOrder = SortOrder,
            .CreatedAtUtc = CreatedAtUtc,
            .UpdatedAtUtc = UpdatedAtUtc
        }
    End Function

End Class
