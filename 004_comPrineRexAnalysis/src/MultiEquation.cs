/*
 * Keeps an ordered list of Equation objects and evaluates them as a chain, each result feeding the
 * next; with none, Solve returns its input unchanged. Only the constructors and the preset
 * factories add equations. FahrenheitToCelcius subtracts 32 and then multiplies by 5/9, so 212
 * becomes 180 and then 100. The (double) cast makes 5/9 a fraction rather than the integer 0.
 */
#region Using directives

using System.Collections;

#endregion

namespace com.PrineRex.Analysis
{
/// <summary>
/// A sequence of quadratic equations applied one after another.
/// </summary>
public class MultiEquation
{

    #region Instance variables
    private ArrayList eqs = new ArrayList();
    #endregion  



    #region Static methods  //Create preset multi-equations

    public static MultiEquation FahrenheitToCelcius()
    {
        MultiEquation multi = new MultiEquation();

        Equation eq1 = new Equation(0, 1, -(32));
        multi.AddEquation(eq1);


        Equation eq2 = new Equation(0, (double) 5/9, 0);
        multi.AddEquation(eq2);


        return multi;

    }



    public static MultiEquation CelciusToFahrenheit()
    {
        MultiEquation multi = new MultiEquation();

        // A single linear step, 9/5·x + 32, so 100 becomes 212.
        Equation eq1 = new Equation(0, (double) 9/5, 32);

        multi.AddEquation(eq1);


        return multi;

    }



    #endregion


    #region Constructors

    public MultiEquation(){}



    public MultiEquation(double a, double b, double c)
    {
        Equation eq = new Equation(a, b, c);

        AddEquation(eq);
    }


    #endregion



    #region Equation Methods

    private void AddEquation(Equation e)
    {
        eqs.Add(e);
    }


    /// <summary>
    /// Solves the equations in sequence, feeding each result into the next.
    /// </summary>
    /// <param name="x"></param>
    public double Solve(double x)
    {
        for (int i = 0; i < eqs.Count; i++)
        {

            Equation e = (Equation) eqs[i];

            x = e.Solve(x);
        }


        return x;
    }

    #endregion
}
}
