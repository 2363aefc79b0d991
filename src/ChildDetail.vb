' Plain property bags that mirror JSON payloads for a missing-person search and a single case
' detail. ChildSearchRoot carries a page of ChildSearchPerson hits plus label text.
' ChildDetailRoot wraps one ChildDetail, whose otherChildList nests further ChildDetail records.
' With Newtonsoft.Json's default mapping, a key absent from the JSON leaves the property at its
' default: Nothing for strings and lists, False, 0 or DateTime.MinValue for value types.
Imports Newtonsoft.Json


Public Class ChildSearchLabels

    Public Property months As String
    Public Property missingFrom As String
    Public Property missingSince As String
    Public Property days As String
    Public Property ageNow As String
End Class
''' <summary>
''' missingDate is a String here but a DateTime in ChildDetail, so moving a hit into a detail record
''' needs a parse step.
''' </summary>
Public Class ChildSearchPerson
    Public Property caseNumber As String
    Public Property orgPrefix As String
    Public Property orgName As String
    Public Property isChild As Boolean
    Public Property seqNumber As Integer
    Public Property langId As String
    Public Property firstName As String
    Public Property lastName As String
    Public Property middleName As String
    Public Property missingCity As String
    Public Property missingCounty As String
    Public Property missingState As String
    Public Property missingCountry As String
    Public Property missingDate As String
    Public Property age As Integer
    Public Property inMonth As Boolean
    Public Property inDay As Boolean
    Public Property approxAge As String
    Public Property hasThumbnail As Boolean
    Public Property hasPoster As Boolean
    Public Property thumbnailUrl As String
    Public Property imageUrl As String
    Public Property caseType As String
    Public Property posterTitle As String
    Public Property race As String
End Class
''' <summary>
''' The paging counts are stored as received, and nothing ties totalPages or thisPage to
''' totalRecords or to the length of persons.
''' </summary>
Public Class ChildSearchRoot
    Public Property status As String
    Public Property subject As String
    Public Property showDisclaimer As Boolean
    Public Property showICMECHelp As Boolean
    Public Property totalRecords As Integer
    Public Property totalPages As Integer
    Public Property thisPage As Integer
    Public Property labels As ChildSearchLabels
    Public Property persons As List(Of ChildSearchPerson)
End Class
''' <summary>
''' Holds no logic and checks no value, so any parsing, unit handling or cross-field checks fall to
''' the calling code.
''' </summary>
Public Class ChildDetail
    Public Property hasAgedPhoto As Boolean
    Public Property hasExtraPhoto As Boolean
    Public Property extraPhotoFor As String
    Public Property possibleLocation As String

    Public Property caseNumber As String
    Public Property orgPrefix As String
    Public Property seqNumber As Integer
    Public Property langId As String
    Public Property userLangId As String
    Public Property firstName As String
    Public Property lastName As String
    Public Property middleName As String
    Public Property approxAge As String
    Public Property sex As String
    Public Property race As String
    ''' <summary>
    ''' As a non-nullable DateTime, a missing birth date cannot be told apart from
    ''' DateTime.MinValue.
    ''' </summary>
    Public Property birthDate As DateTime
    Public Property height As Integer
    ''' <summary>
    ''' The flag travels beside height and is never applied, so height holds a bare number whose
    ''' unit depends on it; weightInPound pairs with weight the same way.
    ''' </summary>
    Public Property heightInInch As Boolean
    Public Property weight As Integer
    Public Property weightInPound As Boolean
    Public Property eyeColor As String
    Public Property hairColor As String
    Public Property hasPhoto As Boolean
    Public Property hasThumbnail As Boolean
    Public Property hasPoster As Boolean

    ''' <summary>
    ''' Recursive type, so each nested child may carry its own otherChildList.
    ''' </summary>
    Public Property otherChildList As List(Of ChildDetail)
    Public Property otherCsawList As List(Of OtherCsaw)
    Public Property caseType As String
    Public Property missingDate As DateTime
    ''' <summary>
    ''' Kept alongside the DateTime above, so the two can disagree if the source sends them
    ''' inconsistently.
    ''' </summary>
    Public Property missingDateOnly As String
    Public Property missingCity As String
    Public Property missingCounty As String
    Public Property missingState As String
    Public Property missingProvince As String
    Public Property missingCountry As String
    Public Property circumstance As String
    Public Property profileNarrative As String
    Public Property orgName As String
    Public Property orgContactInfo As String
    Public Property orgLogo As String
    Public Property isClearinghouse As Boolean
    Public Property isChild As Boolean
    Public Property repSightURL As String
    Public Property inMonth As Boolean
    Public Property inDay As Boolean
    Public Property age As Integer
    Public Property altContact As String
    Public Property photoMap As String
    Public Property ncic As String
    Public Property namUs As String
    Public Property maxHeight As Integer
    Public Property maxWeight As Integer

End Class
Public Class ChildDetailRoot

    Public Property status As String
    Public Property msg As String
    ''' <summary>
    ''' Nothing when the payload has no childBean key, so check it before reading fields.
    ''' </summary>
    Public Property childBean As ChildDetail
    Public Property posterlangs As String

End Class
''' <summary>
''' An entry of ChildDetail.otherCsawList. None of its values is read, so it holds none.
''' </summary>
Public Class OtherCsaw
End Class
''' <summary>
''' The empty constructor only chains to the base default, so keys compare with the default
''' case-sensitive string comparer.
''' </summary>
Public Class DesignTimeStringDictionary
    Inherits Dictionary(Of String, String)

    Public Sub New()

    End Sub
End Class
