/*
 * Turns a JSON object into the matching LorvoniaCommEvent subclass, chosen by its type string,
 * then lets Newtonsoft.Json fill the remaining fields. CanConvert claims the base type and every
 * subclass. ReadJson loads the whole object first, so the type key can appear anywhere in it. Any
 * failure is logged and turned into a null result instead of an exception, and writing is not
 * supported.
 */
using ResponseWare;
using System;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;
using NLog;

internal class LorvoniaJSONConverter : JsonConverter
{
    private static Logger logger = LogManager.GetCurrentClassLogger();

    public override bool CanConvert(Type objectType)
    {
        return typeof(LorvoniaCommEvent).IsAssignableFrom(objectType);
    }

    public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
    {
        try
        {
            JObject jsonType = JObject.Load(reader);
            // Without a type key the result is null.
            if (jsonType["type"] != null)
            {
                LorvoniaCommEvent ev = null;

                String typeValue = jsonType["type"].Value<String>();
                // The six connection events share ParticipantEventMessage, and
                // PARTICIPANT_CONNECTED gets ParticipantConnectedMessage. Types without a case
                // here, such as PARAM_RESPONSE or QUEUE_CLEAR, fall to default and become a plain
                // LorvoniaCommEvent.
                switch(typeValue)
                {
                    case LorvoniaCommEvent.PARTICIPANT_CONNECTED:
                        {
                            ev = new ParticipantConnectedMessage();
                            break;
                        }
                    case LorvoniaCommEvent.PARTICIPANT_LEFT_SESSION:
                    case LorvoniaCommEvent.PARTICIPANT_GAINED_FOCUS:
                    case LorvoniaCommEvent.PARTICIPANT_JOIN_SESSION:
                    case LorvoniaCommEvent.PARTICIPANT_LOST_FOCUS:
                    case LorvoniaCommEvent.PARTICIPANT_DISCONNECT:
                    case LorvoniaCommEvent.PARTICIPANT_RECOVERY:
                        {
                            ev = new ParticipantEventMessage();
                            break;
                        }
                    case LorvoniaCommEvent.PARTICIPANT_RESPONSE:
                        {
                            ev = new ParticipantResponse();
                            break;
                        }
                    case LorvoniaCommEvent.PARTICIPANT_CLEAR_RESPONSE:
                        {
                            ev = new ParticipantClearResponse();
                            break;
                        }
                    case LorvoniaCommEvent.FEEDBACK_MESSAGE:
                        {
                            ev = new ParticipantFeedback();
                            break;
                        }
                    case LorvoniaCommEvent.PARTICIPANT_MESSAGE:
                        {
                            ev = new ParticipantMessageMessage();
                            break;
                        }
                    case LorvoniaCommEvent.ACK:
                        {
                            ev = new BundleAckEvent();
                            break;
                        }
                    case LorvoniaCommEvent.FAILED_ACK:
                        {
                            ev = new FailedAckEvent();
                            break;
                        }
                    default:
                        {
                            ev = new LorvoniaCommEvent();
                            break;
                        }
                }

                // Populate fills the chosen instance from a fresh reader over the buffered object;
                // {"type":"ACK","id":"x","numberOfMessages":3} yields a BundleAckEvent with id x
                // and count 3.
                serializer.Populate(jsonType.CreateReader(), ev);
                return ev;
            }
            else
            {
                return null;
            }
        }
        catch (Exception e)
        {
            logger.Error(e);

            return null;
        }

    }

    public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
    {
        // Serializing these events through this converter throws.
        throw new NotImplementedException();
    }
}
