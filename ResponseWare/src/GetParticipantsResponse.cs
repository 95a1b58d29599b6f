/*
 * Holds the participants list, each entry a ParticipantConnectedMessage with its fields.
 */
using System.Collections.Generic;
using ResponseWare;

internal class GetParticipantsResponse
{
    public List<ParticipantConnectedMessage> participants;
}
