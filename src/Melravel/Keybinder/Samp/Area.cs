/*
 * Holds a named axis-aligned box given by two corners and answers point-inclusion and volume
 * queries. Both assume X1<=X2, Y1<=Y2 and Z1<=Z2, since nothing reorders the corners.
 */
namespace Melravel.Keybinder.Samp
{
    // Benannter, achsenparalleler Quader auf der Karte.
    internal sealed class Area
    {
        public Area(string name, float x1, float y1, float z1, float x2, float y2, float z2)
        {
            Name = name;
            X1 = x1; Y1 = y1; Z1 = z1;
            X2 = x2; Y2 = y2; Z2 = z2;
        }

        public string Name { get; }
        public float X1 { get; }
        public float Y1 { get; }
        public float Z1 { get; }
        public float X2 { get; }
        public float Y2 { get; }
        public float Z2 { get; }

        /// <summary>
        /// Bounds are inclusive on both sides, so a point lying exactly on a face counts as inside.
        /// </summary>
        public bool Contains(float x, float y, float z)
        {
            return x >= X1 && y >= Y1 && z >= Z1 && x <= X2 && y <= Y2 && z <= Z2;
        }

        /// <summary>
        /// With corners (0,0,0) and (2,3,4) this gives 2*3*4 = 24. Swapped corners can make the
        /// product negative.
        /// </summary>
        public float Volume
        {
            get { return (X2 - X1) * (Y2 - Y1) * (Z2 - Z1); }
        }
    }
}
