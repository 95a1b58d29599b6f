/*
 * Connection event that adds device details and a list of name/value fields to a participant
 * event. BuildParticipantInformation turns it into a ParticipantInfo by looking up the four
 * identity field names.
 */
using System.Collections.Generic;

public class ParticipantConnectedMessage : ParticipantEventMessage
{
    public const string FIRST_NAME = "FIRST_NAME";
    public const string LAST_NAME = "LAST_NAME";
    public const string USER_ID = "USER_ID";
    public const string EMAIL = "EMAIL";

    public class Field
    {
        public string name;
        public string value;
    }

    public string deviceType;
    public string deviceOsVersion;
    public string appVersion;

    public List<Field> fields;

    /// <summary>
    /// Linear search returning the value of the first exact, case-sensitive name match; null when
    /// fields is null, empty or lacks the name.
    /// </summary>
    public string GetValue(string name)
    {
        if(fields == null || fields.Count == 0)
        {
            return null;
        }

        foreach(Field field in fields)
        {
            if(field.name == name)
            {
                return field.value;
            }
        }

        return null;
    }

    public ParticipantInfo BuildParticipantInformation()
    {
        return new ParticipantInfo()
        {

            deviceId = deviceId,
            firstName = GetValue(FIRST_NAME),
            lastName = GetValue(LAST_NAME),
            email = GetValue(EMAIL),
            userId = GetValue(USER_ID)
        };
    }
}
