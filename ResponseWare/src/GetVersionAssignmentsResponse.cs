/*
 * Holds a list of version assignments, each pairing a device id with a version.
 */
using System.Collections.Generic;
using ResponseWare;

internal class GetVersionAssignmentsResponse
{
    public List<VersionAssignment> assignments;
}
