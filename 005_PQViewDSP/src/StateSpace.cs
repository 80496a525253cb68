/*
 * Turns a single-input single-output transfer function into a companion-matrix realization stored
 * in A, B, C and D, and turns the stored matrices back into a numerator and denominator. Each
 * input is a numerator and denominator polynomial whose coefficient i belongs to power i. The
 * two-argument constructor runs CreateObservableCanonicalForm. ToTransferFunction recomputes
 * det(sI - A) and C adj(sI - A) B + det(sI - A) D from whatever the four public fields hold, so
 * fields set by hand must have matching sizes.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace PQView.DSP
{
    /// <summary>
    /// Holds a single-input single-output model as four polynomial matrices, with A being dim x
    /// dim, B dim x 1, C 1 x dim and D 1 x 1, where dim is the denominator order.
    /// </summary>
    public class StateSpace
    {
        public PolyMatrix A,B,C,D;
        /// <summary>
        /// Leaves A, B, C and D null; they must be assigned before ToTransferFunction is called.
        /// </summary>
        public StateSpace()
        {

        }

        public StateSpace(Polynomial N, Polynomial D, bool LaplaceDomain = false)
        {
            CreateObservableCanonicalForm(N, D, LaplaceDomain);
        }

        /// <summary>
        /// Normalizes by the first nonzero denominator coefficient in array order, dropping zeros
        /// before it, and reads both coefficient lists from the back, so row dim-1 of A holds
        /// -lA[dim], ..., -lA[1] and D holds lB[0].
        /// </summary>
        private void CreateControllableCanonicalForm(Polynomial N,Polynomial D, bool LaplaceDomain = false)
        {
            List<Complex> lA = new List<Complex>();
            List<Complex> lB = new List<Complex>();
            Complex Den0 = 1; //use to normalize the Den
            foreach (Complex cplx in D.Coefficients)
            {
                if (cplx != 0 || lA.Count > 0)
                {
                    if (lA.Count == 0) Den0 = cplx;
                    lA.Add(cplx / Den0);
                }
            }
            foreach (Complex cplx in N.Coefficients)
            {
                lB.Add(cplx / Den0);
            }
            for (int i = 0; i < D.Coefficients.Count() - N.Coefficients.Count(); i++)
            {
                lB.Add(0);
            }

            int dim = lA.Count - 1;

            Polynomial[,] arrA = new Polynomial[dim, dim];
            Polynomial[,] arrB = new Polynomial[dim, 1];
            Polynomial[,] arrC = new Polynomial[1, dim];
            Polynomial[,] arrD = new Polynomial[1, 1];
            

            for(int i=0;i<dim;i++)
            {
                for(int j=0;j<dim;j++)
                {
                    if(i==dim-1)
                    {
                        arrA[i, j] = new Polynomial(-lA[dim - j]);
                    }
                    else if(j==i+1)
                    {
                        arrA[i, j] = new Polynomial(1);
                    }
                    else
                    {
                        arrA[i, j] = new Polynomial(0);
                    }
                }
            }
            for(int i=0;i<dim;i++)
            {
                if(i==dim-1)
                {
                    arrB[i, 0] = new Polynomial(1);
                }
                else
                {
                    arrB[i, 0] = new Polynomial(0);

                }
            }
            for(int j=0;j<dim;j++)
            {
                arrC[0, j] = new Polynomial(lB[dim - j] - lA[dim - j] * lB[0]);
            }
            arrD[0, 0] = new Polynomial(lB[0]);

            A = new PolyMatrix(arrA);
            B = new PolyMatrix(arrB);
            C = new PolyMatrix(arrC);
            this.D = new PolyMatrix(arrD);
        }

        private void CreateObservableCanonicalForm(Polynomial Hs_num, Polynomial Hs_den, bool LaplaceDomain = false)
        {
            List<Complex> lA = new List<Complex>();
            List<Complex> lB = new List<Complex>();
            // The coefficient at Degree is the highest power; dividing every coefficient by it
            // makes the denominator monic, so lA[dim] is 1 and lA[0..dim-1] are the feedback
            // terms.
            Complex Den0 = Hs_den[Hs_den.Degree]; //use to normalize the Den
            foreach (Complex cplx in Hs_den.Coefficients)
            {
                // Every coefficient is kept, zeros of the low powers too; the highest becomes 1.
                lA.Add(cplx / Den0);
            }
            foreach (Complex cplx in Hs_num.Coefficients)
            {
                lB.Add(cplx / Den0);
            }
            // When the numerator is no longer than the denominator, pads it with zeros to the same
            // length, so lB[dim] exists and is the numerator's coefficient of s^dim, zero for a
            // strictly proper function.
            for (int i = 0; i < Hs_den.Coefficients.Count() - Hs_num.Coefficients.Count(); i++)
            {
                lB.Add(0);
            }

            int dim = lA.Count - 1;

            Polynomial[,] arrA = new Polynomial[dim, dim];
            Polynomial[,] arrB = new Polynomial[dim, 1];
            Polynomial[,] arrC = new Polynomial[1, dim];
            Polynomial[,] arrD = new Polynomial[1, 1];

            #region A
            // Companion matrix with ones above the diagonal and -lA[0], ..., -lA[dim-1] in the
            // last row, so det(sI - A) equals the normalized denominator; with B the last unit
            // vector, (sI - A)^-1 B is [1, s, ..., s^(dim-1)] over that determinant.
            for (int i = 0; i < dim; i++)
            {
                for (int j = 0; j < dim; j++)
                {
                    if (i == dim - 1)
                    {
                        arrA[i, j] = new Polynomial(-lA[j]);
                    }
                    else if (j == i + 1)
                    {
                        arrA[i, j] = new Polynomial(1);
                    }
                    else
                    {
                        arrA[i, j] = new Polynomial(0);
                    }
                }
            }
            #endregion

            #region B
            for (int i = 0; i < dim; i++)
            {
                if (i == dim-1)
                {
                    arrB[i, 0] = new Polynomial(1);
                }
                else
                {
                    arrB[i, 0] = new Polynomial(0);

                }
            }
            #endregion

            #region C
            // Subtracting lA[j] * lB[dim] takes out the direct-feedthrough part, so C times that
            // vector plus D gives back the numerator. Example: N = 1 + 2s, D = 2 + 3s + s^2 gives
            // lA = {2, 3, 1}, lB = {1, 2, 0}, A = [[0, 1], [-2, -3]], C = [1, 2], D = 0.
            for (int j = 0; j < dim; j++)
            {
                arrC[0, j] = new Polynomial(lB[j] - lA[j] * lB[dim]);
            }
            #endregion

            #region D
            arrD[0, 0] = new Polynomial(lB[dim]);
            #endregion

            A = new PolyMatrix(arrA);
            B = new PolyMatrix(arrB);
            C = new PolyMatrix(arrC);
            this.D = new PolyMatrix(arrD);
        }

        /// <summary>
        /// Convert PQView.DSP.StateSpace to transfer function in Laplace or Z domain
        /// </summary>
        /// <param name="N"></param>
        /// <param name="D"></param>
        /// <param name="invertZ"></param>
        public void ToTransferFunction(out Polynomial N, out Polynomial D, bool invertZ)
        {

            PolyMatrix I = new PolyMatrix(A.RowCount, new Polynomial(1));
            Polynomial s = new Polynomial(new Complex[] { 0, 1 });

            // det(sI - A) gives the denominator; the numerator is the single entry of the 1 x 1
            // result of C adj(sI - A) B + det(sI - A) D, which is C (sI - A)^-1 B + D put over a
            // common denominator.
            D = (s * I.Clone() - A.Clone()).Determinant();
            N = (C.Clone() * (s * I.Clone() - A.Clone()).Adjunct() * B.Clone() + (s * I.Clone() - A.Clone()).Determinant() * this.D.Clone())[1, 1];

            // Drops zero coefficients from the highest power downwards and writes the shorter
            // array back into N and D; an all-zero polynomial ends with no coefficients.
            foreach(Polynomial p in new Polynomial[] { N, D })
            {
                List<Complex> l = new List<Complex>(p.Coefficients);
                for (int i = l.Count - 1; i >= 0; i--)
                {
                    if (l[i] != 0)
                        break;

                    l.RemoveAt(i);
                }
                p.Coefficients = l.ToArray();
            }

            // Mirror runs after trimming, on both polynomials, only when invertZ is set.
            if (invertZ)
            {
                N = N.Mirror();
                D = D.Mirror();
            }
                
        }
    }
}
