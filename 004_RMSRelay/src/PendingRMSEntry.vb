''' <summary>
''' List entry for messages waiting for RMS gateway availability. 
''' </summary>
Public Class PendingRMSEntry

    Public strCallsign As String                    ' target RMS gateway

    Public strFrequency As String                   ' used frequency for connection

    ''' <summary>
    ''' Both SetRouteEvaluation overloads overwrite this with the path quality of the evaluated
    ''' node or hop, so any earlier rating is lost once a route is evaluated.
    ''' </summary>
    Public intQuality As Integer                    ' connection quality rating

    ''' <summary>
    ''' Neither SetRouteEvaluation overload sets this rating; the evaluated risk goes into
    ''' intHopRisk and intTotalRisk instead.
    ''' </summary>
    Public intReliability As Integer                ' connection reliability rating

    ''' <summary>
    ''' Left untouched by route evaluation, so it keeps whatever value the caller assigned.
    ''' </summary>
    Public intPactorLevel As Integer

    ''' <summary>
    ''' Not created with the entry, so it stays Nothing until a caller assigns a list.
    ''' </summary>
    Public lstRecipients As List(Of String)         ' list of emails waiting to be sent to RMS

    ' Store the first message ID and its addressee for routing decisions
    Public strFirstMessageId As String
    Public strFirstMessageDest As String

    ''' <summary>
    ''' The route fields below keep their defaults until a SetRouteEvaluation call succeeds, and
    ''' blnHaveRouteEvaluation tells an evaluated entry apart from one whose zeros are only
    ''' defaults.
    ''' </summary>
    Public strSelectedRoutePath As String = ""
    Public strRouteDecisionID As String = ""
    Public blnHaveRouteEvaluation As Boolean = False
    Public strGridSquare As String = ""
    Public intHistoryBias As Integer = 0
    Public intAdjustedQuality As Integer = 0
    Public intHopRisk As Integer = 0
    Public intTotalRisk As Integer = 0
    Public dblHopElapsedMinutes As Double = 0
    Public dblPropagationWaitMinutes As Double = 0
    Public dblHoldWaitMinutes As Double = 0
    Public dblConnectionOverheadMinutes As Double = 0
    Public dblAutomaticForwardingMinutes As Double = 0
    Public dblManualForwardingMinutes As Double = 0
    Public dblAdditionalForwardingMinutes As Double = 0
    Public dblTransmissionMinutes As Double = 0
    Public dblCoLocatedTransferMinutes As Double = 0
    Public dblRouteCostMinutes As Double = 0
    Public dblSelectionScoreMinutes As Double = 0
    Public dblExpectedRouteMinutes As Double = 0
    ''' <summary>
    ''' Date.MinValue marks an entry that has never been evaluated; after evaluation it holds a
    ''' UTC time.
    ''' </summary>
    Public dttRouteCalculatedUtc As Date = Date.MinValue
    ''' <summary>
    ''' Only the node overload sets this, so a later hop evaluation keeps the byte count from an
    ''' earlier node evaluation.
    ''' </summary>
    Public intRouteMessageBytes As Integer = 0

    ''' <summary>
    ''' Copies the node's quality, risk and delay figures into this entry, but takes the
    ''' expected minutes from the caller rather than from the node. A Nothing node returns
    ''' before anything changes, and the flag stays as it was.
    ''' </summary>
    Public Sub SetRouteEvaluation(objNode As RoutingLib.RMSnode, dblRouteMinutes As Double,
        intMessageBytes As Integer)
        If objNode Is Nothing Then Exit Sub
        blnHaveRouteEvaluation = True
        strSelectedRoutePath = objNode.m_strSelectedRoutePath
        ' Each call makes a new 32-hex-digit identifier, so re-evaluating the same entry gives
        ' it a different decision ID.
        strRouteDecisionID = Guid.NewGuid.ToString("N")
        strGridSquare = objNode.m_strGridSquare
        intQuality = objNode.m_intPathQuality
        intHistoryBias = objNode.m_intHistoryBias
        intAdjustedQuality = objNode.m_intAdjustedPathQuality
        intHopRisk = objNode.m_intHopReliabilityRisk
        intTotalRisk = objNode.m_intReliabilityRisk
        dblHopElapsedMinutes = objNode.m_dblHopElapsedTime
        dblPropagationWaitMinutes = objNode.m_dblPropagationWait
        dblHoldWaitMinutes = objNode.m_dblHoldWait
        dblConnectionOverheadMinutes = objNode.m_dblConnectionOverhead
        dblAutomaticForwardingMinutes = objNode.m_dblAutomaticForwardingDelay
        dblManualForwardingMinutes = objNode.m_dblManualForwardingDelay
        dblAdditionalForwardingMinutes = objNode.m_dblAdditionalForwardingDelay
        dblTransmissionMinutes = objNode.m_dblTransmissionDelay
        dblCoLocatedTransferMinutes = objNode.m_dblCoLocatedTransferDelay
        dblRouteCostMinutes = objNode.m_dblRouteCost
        dblSelectionScoreMinutes = objNode.m_dblSelectionScore
        dblExpectedRouteMinutes = dblRouteMinutes
        dttRouteCalculatedUtc = Date.UtcNow
        ' Negative sizes are clamped, so -5 is stored as 0 and 120 as 120.
        intRouteMessageBytes = Math.Max(0, intMessageBytes)
    End Sub

    ''' <summary>
    ''' Fills the same fields from a single hop. It builds the path itself instead of copying
    ''' it, and it takes the expected minutes from the hop's own delay. A Nothing hop changes
    ''' nothing.
    ''' </summary>
    Public Sub SetRouteEvaluation(objHop As RoutingLib.RouteHop)
        If objHop Is Nothing Then Exit Sub
        blnHaveRouteEvaluation = True
        ' With a site callsign of A and a hop destination of B, the stored path is "A|B|CMS".
        strSelectedRoutePath = Globals.strSiteCallsign & "|" & objHop.m_strDest & "|CMS"
        strRouteDecisionID = Guid.NewGuid.ToString("N")
        strGridSquare = objHop.m_strGridSquare
        intQuality = objHop.m_intPathQuality
        intHistoryBias = objHop.m_intHistoryBias
        intAdjustedQuality = objHop.m_intAdjustedPathQuality
        intHopRisk = objHop.m_intHopReliabilityRisk
        intTotalRisk = objHop.m_intReliabilityRisk
        dblHopElapsedMinutes = objHop.m_dblHopElapsedTime
        dblPropagationWaitMinutes = objHop.m_dblPropagationWait
        dblHoldWaitMinutes = objHop.m_dblHoldWait
        dblConnectionOverheadMinutes = objHop.m_dblConnectionOverhead
        dblAutomaticForwardingMinutes = objHop.m_dblAutomaticForwardingDelay
        dblManualForwardingMinutes = objHop.m_dblManualForwardingDelay
        dblAdditionalForwardingMinutes = objHop.m_dblAdditionalForwardingDelay
        dblTransmissionMinutes = objHop.m_dblTransmissionDelay
        dblCoLocatedTransferMinutes = objHop.m_dblCoLocatedTransferDelay
        dblRouteCostMinutes = objHop.m_dblRouteCost
        dblSelectionScoreMinutes = objHop.m_dblSelectionScore
        dblExpectedRouteMinutes = objHop.m_dblDelay
        dttRouteCalculatedUtc = Date.UtcNow
    End Sub

End Class
