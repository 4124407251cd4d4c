namespace EvvaVio.Model.Responses
{
    /// <summary>
    /// Where a plate sits in the image, in pixels.
    /// </summary>
    public class BoundingBox
    {
        public int X { get; set; }

        public int Y { get; set; }

        public int Width { get; set; }

        public int Height { get; set; }
    }
}
