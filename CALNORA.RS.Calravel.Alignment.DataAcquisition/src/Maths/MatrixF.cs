/*
 * Stores a dense matrix of doubles and provides the transpose, inverse and product that
 * AngleUtil.SolveQuadratic uses to form the least squares solution (A^T A)^-1 A^T Y. Transpose,
 * Inverse and the product each build and return a new MatrixF and leave their operands unchanged;
 * only the indexer setter changes a matrix in place. Size mismatches and singular matrices are
 * reported with InvalidOperationException.
 */
using System;

namespace CALNORA.RS.Calravel.Framework.Maths
{
    /// <summary>
    /// A dense matrix of rows x columns
    /// </summary>
    public class MatrixF
    {
        public MatrixF(int nRows, int nCols)
        {
            // The array starts filled with zeros; a negative size throws OverflowException, and
            // zero rows or columns give an empty matrix.
            m_afValues = new double[nRows, nCols];
        }

        public int Rows { get { return m_afValues.GetLength(0); } }

        public int Cols { get { return m_afValues.GetLength(1); } }

        public double this[int nRow, int nCol]
        {
            get { return m_afValues[nRow, nCol]; }
            set { m_afValues[nRow, nCol] = value; }
        }

        public MatrixF Transpose()
        {
            // The result swaps the dimensions, e.g. a 3 x 2 matrix gives a 2 x 3 one, with element
            // [r, c] copied to [c, r].
            MatrixF clsResult = new MatrixF(Cols, Rows);
            for (int nRow = 0; nRow < Rows; nRow++)
            {
                for (int nCol = 0; nCol < Cols; nCol++)
                {
                    clsResult[nCol, nRow] = this[nRow, nCol];
                }
            }
            return clsResult;
        }

        /// <summary>
        /// Inverse of a square matrix by Gauss-Jordan elimination with partial pivoting
        /// </summary>
        /// <exception cref="InvalidOperationException">The matrix is not square or is singular</exception>
        public MatrixF Inverse()
        {
            int nSize = Rows;
            if (nSize != Cols)
            {
                throw new InvalidOperationException("Only a square matrix has an inverse");
            }
            // The elimination works on a copy so this matrix is not changed, while the result
            // starts as the identity and receives every row operation applied to the copy; once
            // the copy has become the identity, the result is the inverse.
            double[,] afWork = (double[,])m_afValues.Clone();
            MatrixF clsResult = new MatrixF(nSize, nSize);
            for (int nIndex = 0; nIndex < nSize; nIndex++)
            {
                clsResult[nIndex, nIndex] = 1;
            }
            for (int nCol = 0; nCol < nSize; nCol++)
            {
                // Partial pivoting: of the rows at or below the diagonal, the one with the largest
                // absolute value in this column becomes the pivot, avoiding a division by a small
                // or zero entry when a larger one is available.
                int nPivot = nCol;
                for (int nRow = nCol + 1; nRow < nSize; nRow++)
                {
                    if (Math.Abs(afWork[nRow, nCol]) > Math.Abs(afWork[nPivot, nCol]))
                    {
                        nPivot = nRow;
                    }
                }
                // Only a pivot whose magnitude is below 1e-300 counts as singular, so a nearly
                // singular matrix still returns an inverse with very large entries.
                if (Math.Abs(afWork[nPivot, nCol]) < 1e-300)
                {
                    throw new InvalidOperationException("Matrix is singular");
                }
                // Swapping the same rows in both arrays keeps them in step, and a pivot already on
                // the diagonal swaps a row with itself. For [[0,1],[1,0]] the first column picks
                // row 1, and the swap turns the copy into the identity and the result into
                // [[0,1],[1,0]], its own inverse.
                for (int nSwap = 0; nSwap < nSize; nSwap++)
                {
                    double fTmp = afWork[nCol, nSwap]; afWork[nCol, nSwap] = afWork[nPivot, nSwap]; afWork[nPivot, nSwap] = fTmp;
                    fTmp = clsResult[nCol, nSwap]; clsResult[nCol, nSwap] = clsResult[nPivot, nSwap]; clsResult[nPivot, nSwap] = fTmp;
                }
                // The pivot is read before the loop, because dividing the row in place changes
                // afWork[nCol, nCol] to 1 partway through.
                double fScale = afWork[nCol, nCol];
                for (int nIndex = 0; nIndex < nSize; nIndex++)
                {
                    afWork[nCol, nIndex] /= fScale;
                    clsResult[nCol, nIndex] /= fScale;
                }
                for (int nRow = 0; nRow < nSize; nRow++)
                {
                    double fFactor = afWork[nRow, nCol];
                    // Rows with a zero entry in this column are skipped, since subtracting zero
                    // times the pivot row would change nothing.
                    if (nRow != nCol && fFactor != 0)
                    {
                        for (int nIndex = 0; nIndex < nSize; nIndex++)
                        {
                            afWork[nRow, nIndex] -= fFactor * afWork[nCol, nIndex];
                            clsResult[nRow, nIndex] -= fFactor * clsResult[nCol, nIndex];
                        }
                    }
                }
            }
            return clsResult;
        }

        public static MatrixF operator *(MatrixF clsLeft, MatrixF clsRight)
        {
            // A null operand throws NullReferenceException here; otherwise the inner sizes must
            // match, e.g. 2 x 3 times 3 x 1 gives 2 x 1.
            if (clsLeft.Cols != clsRight.Rows)
            {
                throw new InvalidOperationException("Matrix sizes do not match for multiplication");
            }
            MatrixF clsResult = new MatrixF(clsLeft.Rows, clsRight.Cols);
            for (int nRow = 0; nRow < clsLeft.Rows; nRow++)
            {
                for (int nCol = 0; nCol < clsRight.Cols; nCol++)
                {
                    // Each entry is the dot product of a left row and a right column.
                    double fSum = 0;
                    for (int nIndex = 0; nIndex < clsLeft.Cols; nIndex++)
                    {
                        fSum += clsLeft[nRow, nIndex] * clsRight[nIndex, nCol];
                    }
                    clsResult[nRow, nCol] = fSum;
                }
            }
            return clsResult;
        }

        private readonly double[,] m_afValues;
    }
}
