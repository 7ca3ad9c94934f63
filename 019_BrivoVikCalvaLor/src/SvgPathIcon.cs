/*
 * Turns SVG path "d" strings into one GraphicsPath, scaled uniformly from a square viewBox and
 * centred in a target rectangle. Build works out the scale and offsets once, then Append parses
 * each string with a small state machine. Append keeps the current point, subpath start and
 * previous control point in viewBox units, and maps them to the target only when a segment is
 * emitted. Quadratic curves become cubic Béziers, because GraphicsPath only accepts cubic ones.
 */
using System;
using System.Drawing;
using System.Drawing.Drawing2D;
using System.Globalization;

namespace BrivoVik.CalvaLor
{
    // Costruisce un GraphicsPath dai comandi path SVG "d=" (M/m, L/l, H/h, V/v,
    // C/c, S/s, Q/q, T/t, Z/z), scalato e centrato nel rettangolo di destinazione
    // a partire da un viewBox quadrato.
    internal static class SvgPathIcon
    {
        public static GraphicsPath Build(float viewBoxSize, RectangleF targetRect,
                                         params string[] pathData)
        {
            // Winding fill matches the nonzero rule, so overlapping subpaths fill without holes
            // appearing where they cross.
            GraphicsPath gp = new GraphicsPath(FillMode.Winding);
            // The smaller side sets the scale and the other axis is centred. Example: viewBox 24
            // and target (10,20,48,32) give scale 32/24 ≈ 1.333, ox = 10 + (48 − 32)/2 = 18 and oy
            // = 20.
            float scale = Math.Min(targetRect.Width, targetRect.Height) / viewBoxSize;
            float ox = targetRect.Left + (targetRect.Width  - viewBoxSize * scale) / 2f;
            float oy = targetRect.Top  + (targetRect.Height - viewBoxSize * scale) / 2f;
            // Each string restarts at (0,0) with no carried command, but all of them add figures
            // to the same path.
            foreach (string d in pathData) Append(gp, d, scale, ox, oy);
            return gp;
        }

        private static void Append(GraphicsPath path, string d, float scale, float ox, float oy)
        {
            int i = 0;
            // Stays null until the first command letter, so leading numbers end parsing at once.
            char? cmd = null;
            // Only S and T read this, to decide whether to reflect the previous control point.
            char prevCmd = '\0';
            // The current point and subpath start are kept in unscaled viewBox units, so relative
            // offsets are added before the transform and never scaled twice.
            float cx = 0, cy = 0, startX = 0, startY = 0;
            // Holds the last cubic second control point (after C/S) or the quadratic control point
            // (after Q/T).
            float prevCx = 0, prevCy = 0;

            while (true)
            {
                SkipWs(d, ref i);
                if (i >= d.Length) break;
                char token = d[i];
                // A number where a letter could stand repeats the current command. For example,
                // "L1 2 3 4" draws two lines and "M0 0 5 5" moves and then draws a line to (5,5).
                if (char.IsLetter(token)) { cmd = token; i++; }   // nuovo comando
                else if (!cmd.HasValue) break;                    // dati orfani: stream corrotto
                else if (cmd == 'M') cmd = 'L';                   // dopo M: impliciti L
                else if (cmd == 'm') cmd = 'l';                   // dopo m: impliciti l
                bool rel = char.IsLower(cmd.Value);
                char c = char.ToUpperInvariant(cmd.Value);

                switch (c)
                {
                    case 'M': {
                        float x = NextNum(d, ref i), y = NextNum(d, ref i);
                        // The first m in a string is relative to (0,0), so it behaves like an
                        // absolute move.
                        if (rel) { x += cx; y += cy; }
                        cx = x; cy = y; startX = x; startY = y;
                        // No point is added here. The figure begins with the next segment, which
                        // starts from cx,cy.
                        path.StartFigure();
                        prevCmd = 'M';
                        break;
                    }
                    case 'L': {
                        float x = NextNum(d, ref i), y = NextNum(d, ref i);
                        if (rel) { x += cx; y += cy; }
                        path.AddLine(Tx(cx, scale, ox), Ty(cy, scale, oy), Tx(x, scale, ox), Ty(y, scale, oy));
                        cx = x; cy = y;
                        prevCmd = 'L';
                        break;
                    }
                    case 'H': {
                        float x = NextNum(d, ref i);
                        if (rel) x += cx;
                        path.AddLine(Tx(cx, scale, ox), Ty(cy, scale, oy), Tx(x, scale, ox), Ty(cy, scale, oy));
                        cx = x;
                        prevCmd = 'H';
                        break;
                    }
                    case 'V': {
                        float y = NextNum(d, ref i);
                        if (rel) y += cy;
                        path.AddLine(Tx(cx, scale, ox), Ty(cy, scale, oy), Tx(cx, scale, ox), Ty(y, scale, oy));
                        cy = y;
                        prevCmd = 'V';
                        break;
                    }
                    case 'C': {
                        float x1 = NextNum(d, ref i), y1 = NextNum(d, ref i);
                        float x2 = NextNum(d, ref i), y2 = NextNum(d, ref i);
                        float x = NextNum(d, ref i), y = NextNum(d, ref i);
                        if (rel) { x1 += cx; y1 += cy; x2 += cx; y2 += cy; x += cx; y += cy; }
                        path.AddBezier(Tx(cx, scale, ox), Ty(cy, scale, oy),
                                       Tx(x1, scale, ox), Ty(y1, scale, oy),
                                       Tx(x2, scale, ox), Ty(y2, scale, oy),
                                       Tx(x,  scale, ox), Ty(y,  scale, oy));
                        // Kept so that a following S can mirror it through the new current point.
                        prevCx = x2; prevCy = y2;
                        cx = x; cy = y;
                        prevCmd = 'C';
                        break;
                    }
                    case 'S': {
                        float x2 = NextNum(d, ref i), y2 = NextNum(d, ref i);
                        float x = NextNum(d, ref i), y = NextNum(d, ref i);
                        if (rel) { x2 += cx; y2 += cy; x += cx; y += cy; }
                        float c1x, c1y;
                        if (prevCmd == 'C' || prevCmd == 'S')
                        {   // riflessione del punto di controllo precedente
                            // Example: current x 10 and previous second control x 7 give a first
                            // control x of 2·10 − 7 = 13.
                            c1x = 2f * cx - prevCx; c1y = 2f * cy - prevCy;
                        }
                        else { c1x = cx; c1y = cy; }
                        path.AddBezier(Tx(cx, scale, ox), Ty(cy, scale, oy),
                                       Tx(c1x, scale, ox), Ty(c1y, scale, oy),
                                       Tx(x2, scale, ox), Ty(y2, scale, oy),
                                       Tx(x,  scale, ox), Ty(y,  scale, oy));
                        prevCx = x2; prevCy = y2;
                        cx = x; cy = y;
                        prevCmd = 'S';
                        break;
                    }
                    case 'Q': {
                        float x1 = NextNum(d, ref i), y1 = NextNum(d, ref i);
                        float x = NextNum(d, ref i), y = NextNum(d, ref i);
                        if (rel) { x1 += cx; y1 += cy; x += cx; y += cy; }
                        const float k = 2f / 3f;   // conversione quadratica -> cubica
                        // Each cubic control lies two thirds of the way from an end point to the
                        // quadratic control. Example: start 0, control 3 and end 6 give controls 2
                        // and 6 + (2/3)(3 − 6) = 4.
                        float ca1x = cx + k * (x1 - cx), ca1y = cy + k * (y1 - cy);
                        float ca2x = x + k * (x1 - x),  ca2y = y + k * (y1 - y);
                        path.AddBezier(Tx(cx, scale, ox), Ty(cy, scale, oy),
                                       Tx(ca1x, scale, ox), Ty(ca1y, scale, oy),
                                       Tx(ca2x, scale, ox), Ty(ca2y, scale, oy),
                                       Tx(x,  scale, ox), Ty(y,  scale, oy));
                        prevCx = x1; prevCy = y1;
                        cx = x; cy = y;
                        prevCmd = 'Q';
                        break;
                    }
                    case 'T': {
                        float x = NextNum(d, ref i), y = NextNum(d, ref i);
                        if (rel) { x += cx; y += cy; }
                        float c1x, c1y;
                        if (prevCmd == 'Q' || prevCmd == 'T')
                        {
                            // The implied quadratic control is the previous one mirrored through
                            // the current point.
                            c1x = 2f * cx - prevCx; c1y = 2f * cy - prevCy;
                        }
                        else { c1x = cx; c1y = cy; }
                        const float k = 2f / 3f;
                        float ca1x = cx + k * (c1x - cx), ca1y = cy + k * (c1y - cy);
                        float ca2x = x + k * (c1x - x),   ca2y = y + k * (c1y - y);
                        path.AddBezier(Tx(cx, scale, ox), Ty(cy, scale, oy),
                                       Tx(ca1x, scale, ox), Ty(ca1y, scale, oy),
                                       Tx(ca2x, scale, ox), Ty(ca2y, scale, oy),
                                       Tx(x,  scale, ox), Ty(y,  scale, oy));
                        // The reflected control is stored, so a chain of T commands keeps
                        // mirroring from the last implied control.
                        prevCx = c1x; prevCy = c1y;
                        cx = x; cy = y;
                        prevCmd = 'T';
                        break;
                    }
                    case 'Z': {
                        path.CloseFigure();
                        // After a close, the current point returns to the subpath start, so
                        // following relative commands are measured from there.
                        cx = startX; cy = startY;
                        prevCmd = 'Z';
                        break;
                    }
                    default: {
                        // Any other letter, such as an arc, stops the rest of this string.
                        // Segments already added stay in the path.
                        i = d.Length;   // abort
                        break;
                    }
                }
            }
        }

        /// <summary>
        /// Maps a viewBox coordinate into target space; Ty does the same for y.
        /// </summary>
        private static float Tx(float x, float scale, float ox) { return ox + x * scale; }
        private static float Ty(float y, float scale, float oy) { return oy + y * scale; }

        /// <summary>
        /// Commas count as separators, just like whitespace.
        /// </summary>
        private static void SkipWs(string s, ref int i)
        {
            while (i < s.Length && (char.IsWhiteSpace(s[i]) || s[i] == ',')) i++;
        }

        /// <summary>
        /// Scans an optional sign, digits with at most one dot, and an optional exponent. Sign and
        /// dot end a number, so "10-5" reads as 10 then −5, and "1.5.5" reads as 1.5 then .5.
        /// </summary>
        private static float NextNum(string d, ref int i)
        {
            SkipWs(d, ref i);
            int start = i;
            if (i < d.Length && (d[i] == '+' || d[i] == '-')) i++;
            bool dot = false;
            while (i < d.Length && (char.IsDigit(d[i]) || (d[i] == '.' && !dot)))
            {
                if (d[i] == '.') dot = true;
                i++;
            }
            if (i < d.Length && (d[i] == 'e' || d[i] == 'E'))
            {
                int save = i;
                i++;
                if (i < d.Length && (d[i] == '+' || d[i] == '-')) i++;
                int digStart = i;
                while (i < d.Length && char.IsDigit(d[i])) i++;
                // A lone "e" is left unread: "2e" yields 2, and parsing resumes at the "e".
                if (i == digStart) i = save;   // backtrack: 'e' not followed by digits
            }
            string tok = d.Substring(start, i - start);
            // Invariant culture keeps '.' as the decimal point. If no number is present the token
            // is empty, float.Parse throws FormatException and the exception leaves Build.
            return float.Parse(tok, (IFormatProvider)CultureInfo.InvariantCulture);
        }
    }
}
