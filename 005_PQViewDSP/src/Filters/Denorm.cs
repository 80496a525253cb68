namespace PQView.DSP.Filters
{
    /// <summary>
    /// Performs S dominio Denormalization and Tranformation
    /// </summary>
    public class Denorm
    {
        /// <summary>
        /// Converts the prototype to the lowpass form
        /// </summary>
        /// <param name="prototypeNom">Prototype nominator</param>
        /// <param name="prototypeDen">Prototype denominator</param>
        /// <param name="cutoffFrequency">Cutoff frequency in radians per second (2 * PI * fc)</param>
        /// <param name="resultNom">Lowpass form nominator</param>
        /// <param name="resultDen">Lowpass form denominator</param>
        public static void LowPass(Polynomial prototypeNom, Polynomial prototypeDen, double cutoffFrequency, out Polynomial resultNom, out Polynomial resultDen)
        {
            StateSpace prototype = new StateSpace(prototypeNom, prototypeDen);

            // Scaling A and B by wc replaces s with s/wc, which moves the cutoff from 1 rad/s to
            // wc.
            prototype.A = prototype.A * cutoffFrequency;
            prototype.B = prototype.B * cutoffFrequency;

            prototype.ToTransferFunction(out resultNom, out resultDen,false);
        }

        /// <summary>
        /// Converts the prototype to the highpass form
        /// </summary>
        /// <param name="prototypeNom">Prototype nominator</param>
        /// <param name="prototypeDen">Prototype denominator</param>
        /// <param name="cutoffFrequency">Cutoff frequency in radians per second (2 * PI * fc)</param>
        /// <param name="resultNom">Lowpass form nominator</param>
        /// <param name="resultDen">Lowpass form denominator</param>
        public static void HighPass(Polynomial prototypeNom, Polynomial prototypeDen, double cutoffFrequency, out Polynomial resultNom, out Polynomial resultDen)
        {
            StateSpace prototype = new StateSpace(prototypeNom, prototypeDen);

            StateSpace result = new StateSpace(prototypeNom, prototypeDen);

            // Replacing s with wc/s uses A inverse. Because of this, the prototype must have a
            // nonsingular A, meaning no pole at s = 0.
            result.A = cutoffFrequency * prototype.A.Inverse();
            result.B = -cutoffFrequency * (prototype.A.Inverse() * prototype.B);
            result.C = prototype.C * prototype.A.Inverse();
            // D for the high-pass equals the prototype gain at s = 0 minus nothing: it is D minus
            // C*A^-1*B.
            result.D = prototype.D - prototype.C * prototype.A.Inverse() * prototype.B;

            result.ToTransferFunction(out resultNom, out resultDen, false);
        }

        /// <summary>
        /// Converts the prototype to the bandpass form
        /// </summary>
        /// <param name="prototypeNom">Prototype nominator</param>
        /// <param name="prototypeDen">Prototype denominator</param>
        /// <param name="centralFrequency">Central frequency in radians per second (2 * PI * fc)</param>
        /// <param name="bandWidth">Bandwidth in radians per second (2 * PI * bw)</param>
        /// <param name="resultNom">Lowpass form nominator</param>
        /// <param name="resultDen">Lowpass form denominator</param>
        public static void BandPass(Polynomial prototypeNom, Polynomial prototypeDen, double centralFrequency, double bandWidth, out Polynomial resultNom, out Polynomial resultDen)
        {
            StateSpace prototype = new StateSpace(prototypeNom, prototypeDen);
            StateSpace result = new StateSpace(prototypeNom, prototypeDen);

            // Q is the center frequency over the bandwidth; for example, 100 rad/s over 20 rad/s
            // gives Q = 5.
            double Q = centralFrequency / bandWidth;

            // The state grows to twice the prototype's size, so the filter order doubles.
            result.A =
                centralFrequency * PolyMatrix.HorizontalConcat(
                    PolyMatrix.VerticalConcat(prototype.A / Q, PolyMatrix.Eye(prototype.A.RowCount)),
                    PolyMatrix.VerticalConcat(-PolyMatrix.Eye(prototype.A.RowCount), PolyMatrix.Zeros(prototype.A.RowCount)));

            result.B =
                centralFrequency * PolyMatrix.HorizontalConcat(
                    prototype.B / Q,
                    PolyMatrix.Zeros(prototype.A.RowCount, 1));

            result.C =
                PolyMatrix.VerticalConcat(
                    prototype.C,
                    PolyMatrix.Zeros(prototype.C.RowCount, prototype.A.RowCount));

            result.D = prototype.D;

            result.ToTransferFunction(out resultNom, out resultDen, false);
        }

        /// <summary>
        /// Converts the prototype to bandstop form
        /// </summary>
        /// <param name="prototypeNom">Prototype nominator</param>
        /// <param name="prototypeDen">Prototype denominator</param>
        /// <param name="centralFrequency">Central frequency in radians per second (2 * PI * fc)</param>
        /// <param name="bandWidth">Bandwidth in radians per second (2 * PI * bw)</param>
        /// <param name="resultNom">Lowpass form nominator</param>
        /// <param name="resultDen">Lowpass form denominator</param>
        public static void BandStop(Polynomial prototypeNom, Polynomial prototypeDen, double centralFrequency, double bandWidth, out Polynomial resultNom, out Polynomial resultDen)
        {
            StateSpace prototype = new StateSpace(prototypeNom, prototypeDen);
            StateSpace result = new StateSpace(prototypeNom, prototypeDen);
            double Q = centralFrequency / bandWidth;

            // Combines the high-pass mapping, through A inverse, with the band doubling, so A must
            // be invertible here as well.
            result.A = PolyMatrix.HorizontalConcat(
                PolyMatrix.VerticalConcat((centralFrequency / Q) * prototype.A.Inverse(), centralFrequency * PolyMatrix.Eye(prototype.A.RowCount)),
                PolyMatrix.VerticalConcat(-centralFrequency * PolyMatrix.Eye(prototype.A.RowCount), PolyMatrix.Zeros(prototype.A.RowCount)));

            result.B = -(centralFrequency / Q) * PolyMatrix.HorizontalConcat(
                    prototype.A.Inverse() * prototype.B,
                    PolyMatrix.Zeros(prototype.A.RowCount, 1));

            result.C = PolyMatrix.VerticalConcat(
                prototype.C * prototype.A.Inverse(),
                PolyMatrix.Zeros(prototype.C.RowCount, prototype.A.RowCount));

            result.D = prototype.D - prototype.C * prototype.A.Inverse() * prototype.B;

            result.ToTransferFunction(out resultNom, out resultDen, false);
        }
    }
}
