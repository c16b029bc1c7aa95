' Holds the string constants used by the publishing code and the identity properties the host
' reads. PNGrobBeleg, PNDetailBeleg and PNAP name the publisher in every PublishInformation call.
' The three address constants select the data collector, colouring and annotation targets, and
' ProvNameBestand is the provider name used in the security policy lookups.
Partial Public Class BELDataProvider

    Public Const PNGrobBeleg As String = "BELEGMan"
    Public Const PNDetailBeleg As String = "DBMan"
    Public Const PNAP As String = "APMan"

    Public Const DataCollectorAdress As String = "TORTERIOPlugIn.DRARALIODataCollector"
    Public Const PropertyColorAdress As String = "Eigenschaftenfärbung"
    Public Const AnnotateAdress As String = "Beschriften"

    Public Const ProvidedNameConst As String = "Belegungsmanagement"
    Public Const ProvNameVersVW As String = "Belegungsmanagement_Versionsverwaltung"
    Public Const ProvNameBestand As String = "Belegungsmanagement_Bestand"
    Public Const ProvNamePlanung As String = "Belegungsmanagement_Planung"

    Public Const SessionDVersList As String = "DVersions"
    Public Const SessionDVersSQL As String = "DVersionsSQL"

    Public ReadOnly Property Name As String Implements IElementsDataProvider.Name
        Get
            Return "BELDataProvider"
        End Get
    End Property

    ''' <summary>
    ''' ProvidedName returns ProvNameBestand rather than ProvidedNameConst; ProvidedName2 and
    ''' ProvidedName3 return empty strings.
    ''' </summary>
    Public ReadOnly Property ProvidedName As String Implements IElementsDataProvider.ProvidedName
        Get
            Return ProvNameBestand
        End Get
    End Property

    Public ReadOnly Property ProvidedName2 As String Implements IElementsDataProvider.ProvidedName2
        Get
            Return String.Empty
        End Get
    End Property

    Public ReadOnly Property ProvidedName3 As String Implements IElementsDataProvider.ProvidedName3
        Get
            Return String.Empty
        End Get
    End Property


End Class
