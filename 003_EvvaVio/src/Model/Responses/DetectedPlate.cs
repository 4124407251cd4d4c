/*
 * One detected plate: a colour, the plate string and its BoundingBox.
 */
namespace EvvaVio.Model.Responses
{
    public class DetectedPlate
    {
        public string Color { get; set; }

        public string Plate { get; set; }

        public BoundingBox Bbox { get; set; }
    }
}
