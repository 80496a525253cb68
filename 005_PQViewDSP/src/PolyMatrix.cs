/*
 * Holds a grid of polynomials and does the matrix algebra a state-space model needs: building
 * blocks (identity, zeros, stacking), entry-wise arithmetic, products, and determinant, adjugate
 * and inverse. Every operator builds a new matrix through Zeros, Clone or Map. The concatenations
 * and the array constructor, however, put the given Polynomial objects or array into the result
 * without copying, so later in-place edits show in both. Inverse calls Adjunct, which computes one
 * Determinant per cofactor, and each Determinant keeps its own memo of minors.
 */
using System;
using System.Collections.Generic;

namespace PQView.DSP
{
    /// <summary>
    /// Matrix of polynomials for the state-space models. The indexer is 1-based: [1,1] is the top
    /// left entry.
    /// </summary>
    public class PolyMatrix
    {
        /// <summary>
        /// Zero-based storage. The indexer shifts by one, while the loops below read m directly
        /// with 0-based indices.
        /// </summary>
        private readonly Polynomial[,] m;

        public PolyMatrix(Polynomial[,] entries)
        {
            // The array is kept as given, not copied, so the caller's later writes to it change
            // this matrix.
            m = entries;
        }

        /// <summary>
        /// n x n matrix with d on the diagonal and 0 elsewhere.
        /// </summary>
        public PolyMatrix(int n, Polynomial d)
        {
            m = new Polynomial[n, n];
            // Each diagonal entry gets its own copy of d's coefficients, so editing one entry
            // leaves d and the other entries alone.
            for (int i = 0; i < n; i++)
                for (int j = 0; j < n; j++)
                    m[i, j] = i == j ? new Polynomial(d.Coefficients) : new Polynomial(0.0);
        }

        public int RowCount
        {
            get { return m.GetLength(0); }
        }

        internal int ColumnCount
        {
            get { return m.GetLength(1); }
        }

        public Polynomial this[int i, int j]
        {
            // Subtracts one from both indices: [1,1] reads m[0,0], and an index of 0 goes outside
            // the array.
            get { return m[i - 1, j - 1]; }
            set { m[i - 1, j - 1] = value; }
        }

        public PolyMatrix Clone()
        {
            // Deep copy: each entry is rebuilt from its coefficients, which Polynomial's Complex[]
            // constructor copies one by one.
            return Map(this, p => new Polynomial(p.Coefficients));
        }

        public static PolyMatrix Eye(int n)
        {
            return new PolyMatrix(n, new Polynomial(1.0));
        }

        public static PolyMatrix Zeros(int n)
        {
            return Zeros(n, n);
        }

        public static PolyMatrix Zeros(int rows, int columns)
        {
            var z = new Polynomial[rows, columns];
            for (int i = 0; i < rows; i++)
                for (int j = 0; j < columns; j++)
                    z[i, j] = new Polynomial(0.0);
            return new PolyMatrix(z);
        }

        /// <summary>
        /// X stacked over Y (same column count).
        /// </summary>
        public static PolyMatrix HorizontalConcat(PolyMatrix X, PolyMatrix Y)
        {
            // Both inputs' entries go in as the same objects, not copies, and the column count
            // comes from X alone.
            var r = Zeros(X.RowCount + Y.RowCount, X.ColumnCount);
            for (int j = 1; j <= X.ColumnCount; j++)
            {
                for (int i = 1; i <= X.RowCount; i++)
                    r[i, j] = X[i, j];
                for (int i = 1; i <= Y.RowCount; i++)
                    r[X.RowCount + i, j] = Y[i, j];
            }
            return r;
        }

        /// <summary>
        /// X beside Y (same row count).
        /// </summary>
        public static PolyMatrix VerticalConcat(PolyMatrix X, PolyMatrix Y)
        {
            var r = Zeros(X.RowCount, X.ColumnCount + Y.ColumnCount);
            for (int i = 1; i <= X.RowCount; i++)
            {
                for (int j = 1; j <= X.ColumnCount; j++)
                    r[i, j] = X[i, j];
                for (int j = 1; j <= Y.ColumnCount; j++)
                    r[i, X.ColumnCount + j] = Y[i, j];
            }
            return r;
        }

        /// <summary>
        /// Determinant by expansion along the rows, each minor (the columns still free) computed
        /// once.
        /// </summary>
        public Polynomial Determinant()
        {
            int n = RowCount;
            // A 0 x 0 matrix has determinant 1, the empty product. Adjunct relies on this for a 1
            // x 1 matrix, where each minor is 0 x 0, so its adjugate is [1].
            if (n == 0)
                return new Polynomial(1.0);
            // (1 << n) - 1 sets one bit per column, all of them free at row 0; for n = 3 that is
            // binary 111. A fresh memo per call keeps minors of another matrix out.
            return Minor(0, (1 << n) - 1, new Dictionary<int, Polynomial>());
        }

        /// <summary>
        /// Expands the given row over the columns still set in freeColumns. The memo can key on
        /// freeColumns alone because the row follows from it: RowCount minus the number of set
        /// bits. For {{2,1},{1,1}}, Minor(0, 0b11) = 2 * Minor(1, 0b10) - 1 * Minor(1, 0b01) = 2 *
        /// 1 - 1 * 1 = 1.
        /// </summary>
        private Polynomial Minor(int row, int freeColumns, Dictionary<int, Polynomial> memo)
        {
            if (row == RowCount)
                return new Polynomial(1.0);
            Polynomial known;
            if (memo.TryGetValue(freeColumns, out known))
                return known;
            Polynomial sum = new Polynomial(0.0);
            int sign = 1;
            for (int j = 0; j < ColumnCount; j++)
            {
                if ((freeColumns & (1 << j)) == 0)
                    continue;
                // Entries equal to the constant 0 are skipped, which spares their whole
                // sub-expansion. The sign still flips below, so the next free column keeps its
                // place in the alternation.
                if (m[row, j] != 0)
                {
                    var term = m[row, j] * Minor(row + 1, freeColumns & ~(1 << j), memo);
                    sum = sign > 0 ? sum + term : sum - term;
                }
                // The sign alternates over free columns only, which gives the checkerboard sign of
                // the minor being expanded.
                sign = -sign;
            }
            memo[freeColumns] = sum;
            return sum;
        }

        /// <summary>
        /// The adjugate: the transpose of the cofactor matrix, so M * Adjunct() = det(M) * I.
        /// </summary>
        public PolyMatrix Adjunct()
        {
            int n = RowCount;
            var r = Zeros(n);
            // Builds each (n-1) x (n-1) submatrix without row i and column j; ra and cb count
            // positions in it.
            for (int i = 0; i < n; i++)
            {
                for (int j = 0; j < n; j++)
                {
                    var sub = new Polynomial[n - 1, n - 1];
                    for (int a = 0, ra = 0; a < n; a++)
                    {
                        if (a == i) continue;
                        for (int b = 0, cb = 0; b < n; b++)
                        {
                            if (b == j) continue;
                            sub[ra, cb++] = m[a, b];
                        }
                        ra++;
                    }
                    var cofactor = new PolyMatrix(sub).Determinant();
                    // Writing to [j, i] rather than [i, j] is the transpose. For {{2,1},{1,1}} the
                    // cofactors are 1, -1, -1, 2, so the adjugate is {{1,-1},{-1,2}}.
                    r.m[j, i] = (i + j) % 2 == 0 ? cofactor : cofactor * -1.0;
                }
            }
            return r;
        }

        /// <summary>
        /// Adjunct() / Determinant(); the entries are taken as constants, so the determinant is
        /// its constant term.
        /// </summary>
        public PolyMatrix Inverse()
        {
            // Only coefficient 0 of the determinant is used. For {{2,1},{1,1}} it is 1, so the
            // inverse equals the adjugate.
            var det = Determinant()[0];
            return Map(Adjunct(), p => p * (1.0 / det));
        }

        private static PolyMatrix Map(PolyMatrix a, Func<Polynomial, Polynomial> f)
        {
            var r = new Polynomial[a.RowCount, a.ColumnCount];
            for (int i = 0; i < a.RowCount; i++)
                for (int j = 0; j < a.ColumnCount; j++)
                    r[i, j] = f(a.m[i, j]);
            return new PolyMatrix(r);
        }

        public static PolyMatrix operator +(PolyMatrix a, PolyMatrix b)
        {
            // The clone only gives r the shape of a, and every entry is then replaced by the sum.
            // The loop reads b at a's indices, so b needs at least a's rows and columns.
            var r = a.Clone();
            for (int i = 0; i < a.RowCount; i++)
                for (int j = 0; j < a.ColumnCount; j++)
                    r.m[i, j] = a.m[i, j] + b.m[i, j];
            return r;
        }

        public static PolyMatrix operator -(PolyMatrix a, PolyMatrix b)
        {
            return a + (-b);
        }

        public static PolyMatrix operator -(PolyMatrix a)
        {
            return Map(a, p => p * -1.0);
        }

        public static PolyMatrix operator *(double k, PolyMatrix a)
        {
            return Map(a, p => p * k);
        }

        public static PolyMatrix operator *(PolyMatrix a, double k)
        {
            return Map(a, p => p * k);
        }

        public static PolyMatrix operator /(PolyMatrix a, double k)
        {
            return Map(a, p => p * (1.0 / k));
        }

        public static PolyMatrix operator *(PolyMatrix a, PolyMatrix b)
        {
            // Row-by-column product over a.ColumnCount terms. Each term multiplies two
            // polynomials, so their degrees add.
            var r = Zeros(a.RowCount, b.ColumnCount);
            for (int i = 0; i < a.RowCount; i++)
                for (int j = 0; j < b.ColumnCount; j++)
                    for (int k = 0; k < a.ColumnCount; k++)
                        r.m[i, j] = r.m[i, j] + a.m[i, k] * b.m[k, j];
            return r;
        }
    }
}
