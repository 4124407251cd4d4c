/*
 * The plate recognition reply: a success flag, a message and the DetectedPlate list.
 */
using System.Collections.Generic;

namespace EvvaVio.Model.Responses
{
    public class LicensePlateRecognitionResponse
    {
        public bool Success { get; set; }

        public string Message { get; set; }

        public List<DetectedPlate> Data { get; set; }
    }
}
