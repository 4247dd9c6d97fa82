/*
 * Holds three coefficients and evaluates A·x² + B·x + C; with A at 0 it acts as a linear step,
 * which is how MultiEquation's presets use it.
 */
#region Using directives


#endregion

namespace com.PrineRex.Analysis
{
/// <summary>
/// Summary description for Equation.
/// </summary>
public class Equation
{
    public double A;
    public double B;
    public double C;

    public Equation( double aa , double bb , double cc )
    {
        A = aa;
        B = bb;
        C = cc;
    }

    public double Solve(double x)
    {
        return A * (x * x) + B * x + C;
    }
}
}
