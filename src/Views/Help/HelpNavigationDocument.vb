Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace Views.Help
    ''' <summary>
    ''' Beschreibt das Wurzeldokument der Hilfenavigation.
    ''' Das Dokument legt fest, welcher Artikel beim Öffnen des Hilfemenüs zuerst geladen wird.
    ''' </summary>
    Public Class HelpNavigationDocument

        ''' <summary>
        ''' Kennung des Artikels, der als Startpunkt der Hilfe angezeigt werden soll.
        ''' </summary>
        ''' <returns>Kennung des Startartikels.</returns>
        Public Property StartArticle As String

        ''' <summary>
        ''' Liste der Navigationsknoten der linken Spalte.
        ''' </summary>
        ''' <returns>Liste der Navigationsknoten.</returns>
        Public Property Nodes As List(Of HelpNavigationNode) = New List(Of HelpNavigationNode)

    End Class
End Namespace
