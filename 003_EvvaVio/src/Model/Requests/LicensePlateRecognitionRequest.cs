namespace EvvaVio.Model.Requests
{
    public class LicensePlateRecognitionRequest
    {
        /// <summary>
        /// The image, in base64, with or without a "data:image/...;base64," prefix.
        /// </summary>
        public string ImageBase64 { get; set; }
    }
}
