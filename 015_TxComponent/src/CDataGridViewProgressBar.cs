/*
 * Paints a DataGridView cell as a glossy progress bar from inside a CellPainting handler. The bar
 * has a white-to-colour upper half over a fading colour lower half, and can also show a short
 * marker that fades into a second colour at a target percentage. The public overloads pack their
 * arguments into colour and percentage arrays and pass them to the private array overload. That
 * overload builds the rectangles and brushes, then paints the background, the bar, the cell
 * content and the border, in that order.
 */
using System;
using System.Windows.Forms;
using System.Drawing;
using System.Drawing.Drawing2D;

public class CDataGridViewProgressBar
{
/// <summary>
/// With no percentage, the gradient fills the whole cell and no frame is drawn.
/// </summary>
public static void PintaDegradado(Color oColor, DataGridViewCellPaintingEventArgs e)
{
   PintaDegradado(oColor, e, -1);
}

public static void PintaDegradado(Color oColor, DataGridViewCellPaintingEventArgs e, int iPorcentaje)
{
    Color[] aColores = { oColor };
    int[] aPorcentajes = { iPorcentaje };
    
    // -1 is a sentinel that becomes an empty percentage array, which the array overload draws as a
    // full-cell gradient without a frame.
    if (iPorcentaje == -1)
        PintaDegradado(aColores, e, new int[]{});
    else
        PintaDegradado(aColores, e, aPorcentajes);
}

public static void PintaDegradado(Color oColor, DataGridViewCellPaintingEventArgs e, int iPorcentaje, int iObjetivo, Color oColorObjetivo)
{
    // The second colour is used only for the target marker, and the second percentage sets where
    // that marker ends.
    Color[] aColores = { oColor, oColorObjetivo };
    int[] aPorcentajes = { iPorcentaje, iObjetivo };
    
    PintaDegradado(aColores, e, aPorcentajes);

}

private static void PintaDegradado(Color[] aColores, DataGridViewCellPaintingEventArgs e, int[] aPorcentajes)
{
    LinearGradientBrush oLguTmp = null;
    LinearGradientBrush oLgu1 = null;
    LinearGradientBrush oLgu2 = null;
    
    Color oColor = aColores[0];
    
    // Any exception is swallowed, and Handled is only set at the end, so a failure leaves the grid
    // to paint the cell its own way.
    try
    {
        // The shifted border rectangle is the origin for every inner rectangle below.
        Rectangle oBorder = new Rectangle(e.CellBounds.X - 1, e.CellBounds.Y - 1, e.CellBounds.Width, e.CellBounds.Height);
        
        // Values above 100 are clamped in place, but negative values pass through. A negative
        // first value draws only the frame and marker, with no bar.
        for (int i = 0; i <= aPorcentajes.Length - 1; i++)
        {
            if (aPorcentajes[i] > 100)
                aPorcentajes[i] = 100;
        }
        
        Rectangle oValor = new Rectangle();
        Rectangle oValor1 = new Rectangle();
        Rectangle contentRect = new Rectangle();
        Rectangle brilloRect = new Rectangle();
        Rectangle brilloObjRect = new Rectangle();
        
        int percentage1 = 0;
        bool hasValue = false;
        
        if (aPorcentajes.Length > 0)
        {
            hasValue = true;
            percentage1 = aPorcentajes[0];
            
            if (percentage1 >= 0)
            {
                // Example: with a cell width of 107, the inner width is 100. At 50%, the width is
                // Round(50 + .49) = 50. With a cell height of 24, the upper half is (24 - 8) / 2 =
                // 8 high.
                oValor = new Rectangle(oBorder.X + 4, oBorder.Y + 4, (int)Math.Round((oBorder.Width - 7) * percentage1 * .01 + .49), (int)Math.Round((oBorder.Height - 8) / 2.0));
                // A width of 0 is raised to 1 so that 0% still shows a sliver and the brush
                // rectangle is never empty.
                if (oValor.Width > oBorder.Width - 7)
                    oValor.Width = oBorder.Width - 7;
                else if (oValor.Width == 0)
                    oValor.Width = 1;
                    
                // The lower half starts one pixel above the upper half's bottom, so the two
                // overlap with no gap.
                oValor1 = new Rectangle(oBorder.X + 4, oValor.Bottom - 1, oValor.Width, oBorder.Height - 6 - oValor.Height);
                contentRect = new Rectangle(oBorder.X + 4, oBorder.Y + 4, oBorder.Width - 7, oBorder.Height - 7);
                oLguTmp = new LinearGradientBrush(oValor, Color.White, Color.FromArgb(180, oColor), LinearGradientMode.Vertical);
                oLgu1 = new LinearGradientBrush(oValor1, oColor, Color.FromArgb(70, oColor), LinearGradientMode.Vertical);
            }
            if (aPorcentajes.Length > 1)
            {
                int percentage2 = aPorcentajes[1];
                // aux is the marker's right edge. The marker is up to 20 pixels wide, clipped at
                // the inner left edge, so a target of 0 gives width 0 and no marker.
                int aux = oBorder.X + 4 + (int)Math.Round((oBorder.Width - 7) * percentage2 * .01 + .49);
                int aux2 = aux - 20;
                if (aux2 < oBorder.X + 4)
                    aux2 = oBorder.X + 4;
                
                brilloObjRect = new Rectangle(aux2, oBorder.Y + 2, aux - aux2, oBorder.Height - 4);
                
                if (brilloObjRect.Width > 0)
                    oLgu2 = new LinearGradientBrush(brilloObjRect, Color.FromArgb(0, aColores[1]), aColores[1], LinearGradientMode.Horizontal);
            }
            
            brilloRect = new Rectangle(oBorder.X + 3, oBorder.Y + 3, oBorder.Width - 6, oBorder.Height - 6);
        }
        else
        {
            oValor = new Rectangle(oBorder.X + 1, oBorder.Y + 1, oBorder.Width - 1, (int)Math.Round(oBorder.Height / 2.0));
            oValor1 = new Rectangle(oBorder.X + 1, oValor.Bottom - 1, oBorder.Width - 1, oBorder.Height - oValor.Height);
            contentRect = new Rectangle(oBorder.X + 1, oBorder.Y + 1, oBorder.Width - 1, oBorder.Height);
            
            oLguTmp = new LinearGradientBrush(oValor, Color.White, Color.FromArgb(180, oColor), LinearGradientMode.Vertical);
            oLgu1 = new LinearGradientBrush(oValor1, oColor, Color.FromArgb(70, oColor), LinearGradientMode.Vertical);
        }
        
        // The content and border are painted last so that the cell text stays on top of the bar.
        e.PaintBackground(e.CellBounds, true);
        
        if (hasValue)
        {
            e.Graphics.DrawRectangle(Pens.DimGray, brilloRect);
        }
        
        if (oLguTmp != null)
        {
            e.Graphics.FillRectangle(Brushes.White, contentRect);
            e.Graphics.FillRectangle(oLguTmp, oValor);
            e.Graphics.FillRectangle(oLgu1, oValor1);
        }
        
        if (oLgu2 != null)
        {
            e.Graphics.FillRectangle(oLgu2, brilloObjRect);
        }
        
        e.PaintContent(oBorder);
        e.Paint(oBorder, DataGridViewPaintParts.Border);
        e.Handled = true;
    }
    catch(Exception)
    {
    }
    finally
    {
        // Brushes are disposed whether painting finished or failed.
        if (oLguTmp != null)
            oLguTmp.Dispose();
            
        oLguTmp = null;
            
        if (oLgu1 != null)
            oLgu1.Dispose();
            
        oLgu1 = null;
            
        if (oLgu2 != null)
            oLgu2.Dispose();
            
        oLgu2 = null;
    }
}

}
