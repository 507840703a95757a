''' <summary>
''' Holds program-wide state shared by the readers and writers. mCards and mCardsStatic store each
''' deal's cards as one string per suit, indexed by hand, suit and deal. iUBh and jUBs carry the
''' loop bounds set while parsing LIN hands.
''' </summary>
Public Module Declarations
    ' its better to put declarations first
    Public sDealerArray(3) As String
    Public Bernasconi As String
    Public Const BerIndex As String = "AKQJT98765432x"
    Public mCards(3, 3, 0) As String
    Public mCardsStatic(3, 3, 0) As String
    Public m99deals As Integer = 99
    Public boptDLMchecked As Boolean
    Public boptPBNchecked As Boolean
    Public bAtLeastOneDealEditedInThisFile As Boolean
    Public sJoinFile As String
    Public sScStringpbn(,) As String
    Public sCard(,) As String
    Public sForListbox() As String
    Public sTElinIN As String = ""
    Public sVersionDate As String
    Public sPublicInputFileNameWithPathAndExtension As String
    Public sContract() As String
    Public sDeclarer() As String
    Public myBTN As Integer
    Public iUBh As Integer
    Public jUBs As Integer
End Module
