' Describes one file or folder entry with its source path, type and optional size, and derives
' German display texts for the type and the size from those values.
Imports WPFLernenUI.Heimdall.Helpers

Namespace Models

    Public Class CollectionItem

        Public Property SourcePath() As String

        Public Property ItemType() As CollectionItemType

        Public Property DisplayName() As String

        Public Property FileSizeBytes() As Long?

        Public ReadOnly Property ItemTypeText() As String
            Get
                ' File maps to "Datei" and Folder to "Ordner"; any other enum value falls through
                ' to "-".
                Select Case Me.ItemType
                    Case CollectionItemType.File
                        Return "Datei"
                    Case CollectionItemType.Folder
                        Return "Ordner"
                End Select

                Return "-"
            End Get
        End Property

        Public ReadOnly Property FileSizeText() As String
            Get
                ' Formatting, including the case where no size is set, is left to
                ' FileSizeHelper.FormatSize.
                Return FileSizeHelper.FormatSize(Me.FileSizeBytes)
            End Get
        End Property

    End Class

End Namespace
