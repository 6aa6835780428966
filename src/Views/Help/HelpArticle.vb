Option Strict On
Option Explicit On

Imports System.Collections.Generic

Namespace Views.Help
    ''' <summary>
    ''' Repräsentiert einen kompletten Hilfeartikel mit Titel, Einleitung und Inhaltsbausteinen.
    ''' </summary>
    Public Class HelpArticle

        ''' <summary>
        ''' Stabile Kennung des Artikels.
        ''' </summary>
        ''' <returns>Artikel-Kennung.</returns>
        Public Property Id As String

        ''' <summary>
        ''' Kategorie zur thematischen Gruppierung.
        ''' </summary>
        ''' <returns>Kategoriebezeichnung des Artikels.</returns>
        Public Property Category As String

        ''' <summary>
        ''' Titel des Artikels.
        ''' </summary>
        ''' <returns>Titel des Artikels.</returns>
        Public Property Title As String

        ''' <summary>
        ''' Einleitungstext des Artikels.
        ''' </summary>
        ''' <returns>Einleitender Artikeltext.</returns>
        Public Property Intro As String

        ''' <summary>
        ''' Liste der Inhaltsbausteine bestehend aus Überschriften, Absätzen, Listen, Hinweisen oder Bildern.
        ''' </summary>
        ''' <returns>Liste der Artikelbausteine.</returns>
        Public Property Blocks As List(Of HelpBlock) = New List(Of HelpBlock)

    End Class

End Namespace
