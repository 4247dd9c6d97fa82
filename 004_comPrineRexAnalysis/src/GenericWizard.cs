/*
 * Steps through a list of experiments, showing each one's generated input form modally: Yes moves
 * forward, No moves back and Cancel ends the run. The shared ExperimentData is handed to each
 * experiment before its form opens and taken back after a successful Process, so later steps see
 * earlier results. When every step finishes, or a step's Process reports errors, the results
 * window opens with that data.
 */
#region Using directives

using System;
using System.Collections;
using System.Collections.Specialized;
using System.Windows.Forms;


#endregion




namespace com.PrineRex.Analysis
{

    public class GenericWizard
{

    #region Fields

    ArrayList _sequence;
    #endregion


    #region Form generic routines
    ExperimentData _expdata;


    public GenericWizard(ArrayList sequence, ExperimentData expdata)
    {


        _sequence = sequence;
        _expdata = expdata;



    }






    /// <summary>
    /// Executes the wizard in the main thread.
    /// </summary>
    /// <returns></returns>
    public bool Run()
    {
        // pointer indexes the current step. Going back from the first step takes it to -1, and the
        // run then ends with false.
        int pointer = 0;




        try
        {

            do
            {

                IExperiment experiment = (IExperiment) _sequence[pointer];

                experiment.Data = _expdata;


                GenericExperimentWizard frm = new GenericExperimentWizard(experiment);

                DialogResult dr = frm.ShowDialog();


                if (dr == DialogResult.No)
                {
                    pointer--;
                }


                if (dr == DialogResult.Cancel)
                {
                    return false;
                }

                if (pointer < 0)
                {
                    return false;
                }



                // Process errors are logged as Error warnings plus one Fatal warning and shown in
                // a message box, and then the loop is left. In that case the results window still
                // opens and Run returns true.
                if (dr == DialogResult.Yes)
                {
                    StringCollection result = experiment.Process();


                    if (result == null || result.Count == 0)
                        //No failure has occurred
                    {

                        _expdata = experiment.Data;

                        pointer++;
                    }
                    else if (result.Count > 0)
                        //Something bad has happened, halt any further processing
                    {
                        string parsedresult = "";

                        foreach (string line in result)
                        {
                            parsedresult += line;
                            parsedresult += "\n";

                            _expdata.Warnings.AddWarning(ExpDataStore.WarningLabels.Error, line);
                        }

                        _expdata.Warnings.AddWarning(ExpDataStore.WarningLabels.Fatal,
                                                     "The test was cancelled with errors.");

                        MessageBox.Show(parsedresult, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);

                        break;
                    }
                }

            } while (pointer < _sequence.Count);

            ExperimentResults ex = new ExperimentResults(_expdata);
            ex.Show();

            return true;
        }
        catch
        {
            // An empty sequence, an entry that is not an IExperiment, or any exception from a form
            // or from Process ends the run here with false.
            MessageBox.Show("An application error has occurred.", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);
        }



        return false;

    }







    #endregion


}
}
