Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace Views.Help
    ''' <summary>
    ''' Beschreibt einen einzelnen Knoten in der Hilfenavigation.
    ''' Ein Knoten kann auf einen Artikel verweisen und untergeordnete Knoten enthalten.
    ''' </summary>
    Public Class HelpNavigationNode

        ''' <summary>
        ''' Sichtbarer Titel des Navigationseintrags.
        ''' </summary>
        ''' <returns>Titel des Navigationsknotens.</returns>
        Public Property Title As String

        ''' <summary>
        ''' Verweis auf den Artikel dieses Knotens.
        ''' </summary>
        ''' <returns>Artikelverweis.</returns>
        Public Property Article As String

        ''' <summary>
        ''' Kennzeichnet, ob der Knoten aufgeklappt ist.
        ''' </summary>
        ''' <returns>True, wenn der Knoten expandiert ist.</returns>
        Public Property IsExpanded As Boolean

        ''' <summary>
        ''' Liste der untergeordneten Navigationsknoten.
        ''' </summary>
        ''' <returns>Untergeordnete Navigationsknoten.</returns>
        Public Property Children As List(Of HelpNavigationNode) = New List(Of HelpNavigationNode)

        ''' <summary>
        ''' Prüft, ob dieser Knoten untergeordnete Knoten besitzt.
        ''' </summary>
        ''' <returns>True, wenn mindestens ein untergeordneter Knoten vorhanden ist.</returns>
        Public ReadOnly Property HasChildren As Boolean
            Get
                ' JSON with "children": null overwrites the list initializer with Nothing. The
                ' null check keeps HasChildren from throwing for such nodes.
                Return Children IsNot Nothing AndAlso Children.Count > 0
            End Get
        End Property

    End Class

End Namespace
