/*
 * Builds a modal input form at run time from the XML definition an experiment supplies: a heading,
 * optional instructions, and one row per child element with a label, a drop list or text box and,
 * when asked for, a unit label. Each row's pieces are stored at the same index in six parallel
 * lists, and UpdateUnitFields and ExtractData walk those lists later. Starting values come from
 * the element's text or from ExperimentRegistry under the row's name. ExtractData writes edited
 * values back to the registry while it builds an experimentsettings XML string. Next passes that
 * string to the experiment for validation and closes the form with Yes only when no errors come
 * back; Quit and Back close it with Cancel and No.
 */
#region Using directives

using System;
using System.Collections;
using System.Collections.Specialized;
using System.Drawing;
using System.Windows.Forms;
using com.PrineRex.Utilities;
using System.Xml;

#endregion



namespace com.PrineRex.Analysis
{
public class GenericExperimentWizard : System.Windows.Forms.Form
{

    #region Fields

    private IExperiment _experiment;
    private System.ComponentModel.IContainer components;
    private System.Windows.Forms.Button buttonQuit;
    private System.Windows.Forms.Label labelError;
    private System.Windows.Forms.Button buttonBack;
    private System.Windows.Forms.Button buttonNext;
    /// <summary>
    /// Six parallel lists with one entry per XML row, in document order, so index i in each list
    /// refers to the same row. Entries must always be added together. An entry is null where a row
    /// has no unit (_unittypes, _unitctrls) or has a type that no branch handles (_datafields).
    /// </summary>
    ArrayList _unittypes = new ArrayList();
    ArrayList _mapnames = new ArrayList();
    ArrayList _datafields = new ArrayList();
    ArrayList _unitctrls = new ArrayList();
    ArrayList _datatypes = new ArrayList();
    ArrayList _descs = new ArrayList();
    #endregion



    #region Form generic routines

    public GenericExperimentWizard(IExperiment experiment)
    {

        // InitializeComponent must run first so the buttons and the error label exist before they
        // are hidden or moved below.
        InitializeComponent();

        FormsRelated.StandardFormSettings(this);



        _experiment = experiment;



        labelError.Visible = false;


        // An exception while parsing or building, for example a missing caption, instructions,
        // heading, name, desc or type attribute, is caught at the end and only makes the red error
        // label visible. Any controls added before the failure stay on the form.
        try
        {

            //Load Experiment XML definition

            XmlDocument doc = new XmlDocument();

            doc.LoadXml(_experiment.GetQueryXML);



            //Build form

            this.Text = doc.DocumentElement.Attributes["caption"].Value;

            string instructions = doc.DocumentElement.Attributes["instructions"].Value; //instructions

            // Instructions get one 30-pixel band, or 60 pixels when longer than 100 characters.
            // The label is added only when the text is not blank.
            int instructionsize = 30;

            if (instructions.Length > 100)
            {
                instructionsize += 30;
            }




            string heading = doc.DocumentElement.Attributes["heading"].Value; //heading



            int x = 10;
            int y = 10;
            int width = 585;
            int rowheight = 20;
            int rowspace = 40;
            int controlwidth = 175;
            int controlwidth2 = 175;
            int unitwidth = 80;
            int unitwidth2 = 100;
            int gapwidth = 5;
            int ypadding = 4;

            Label label = new Label();
            label.Location = new Point(x, y);
            label.Size = new Size(width, rowspace);
            label.Text = heading;
            label.Font = new Font(FontFamily.GenericSansSerif, 14);
            label.TextAlign = ContentAlignment.MiddleLeft;

            Controls.Add(label);


            y += rowspace;


            if (instructions.Trim().Length > 0)
            {
                label = new Label();
                label.Location = new Point(x, y);
                label.Size = new Size(width, instructionsize);
                label.Text = instructions;

                Controls.Add(label);

                y += instructionsize;
            }

            y += 10;

            #region rows

            // selectedUnitX and eventhandler remember the drop list named units, so its handler
            // can be run once after every row exists.
            object unitctrl;


            object selectedUnitX = null;
            EventHandler eventhandler = null;

            foreach (XmlNode node in doc.DocumentElement.ChildNodes)
            {
                object unittype = null;
                object mapname = null;
                object datafield = null;
                object datatype = null;
                unitctrl = null;
                int unitctrlx = 0;


                string name = node.Attributes["name"].Value;
                string desc = node.Attributes["desc"].Value;
                string type = node.Attributes["type"].Value;

                // A value stored earlier under this row's name, for example by ExtractData on a
                // previous showing, replaces the element's default text.
                object existingvalue = ExperimentRegistry.GetItem(name, null);


                mapname = name;
                datatype = type;



                string unit = "";
                XmlAttribute unitattrib = node.Attributes["unit"];
                if (unitattrib != null)
                {
                    unit = unitattrib.Value;
                }


                label = new Label();
                label.Location = new Point(x, y);
                label.Size = new Size(controlwidth, rowheight);
                // Rows of type text get only a label, widened across the input and unit columns.
                // No input branch matches that type, so datafield stays null and ExtractData
                // leaves the row out.
                if (type.ToLower().CompareTo("text") == 0)
                {
                    label.Size = new Size(controlwidth + controlwidth2 + unitwidth2 + 50, rowheight);
                }
                label.Text = desc;
                label.TextAlign = ContentAlignment.MiddleLeft;

                Controls.Add(label);



                //Control

                if (type.ToLower().CompareTo("droplist") == 0)
                {
                    //Drop list

                    ComboBox combo = new ComboBox();

                    combo.DropDownStyle = ComboBoxStyle.DropDownList;


                    // For a drop list, the element's inner text is a comma-separated list of
                    // choices; for example 'Metric,English' gives two items. The pieces are not
                    // trimmed.
                    string selections = node.InnerText;

                    combo.Location = new Point(x+controlwidth+gapwidth, y);
                    combo.Size = new Size(controlwidth2, rowheight);

                    char[] delimiterChars = {','};

                    string[] items = selections.Split(delimiterChars);

                    // findex starts at 0, so the first item is selected unless the stored value
                    // matches an item exactly. Split always returns at least one element, so index
                    // 0 always exists.
                    int index = -1;
                    int findex = 0;

                    string sv = "";

                    // A stored value that is not a string makes the cast throw. The empty catch
                    // then leaves sv blank, so the default selection applies.
                    try
                    {
                        if (existingvalue != null)
                        {
                            sv = (string)existingvalue;
                        }
                    }
                    catch
                    {
                    }

                    foreach (string item in items)
                    {
                        index = combo.Items.Add(item);

                        if (sv.CompareTo(item) == 0)
                        {
                            findex = index;
                        }
                    }

                    combo.SelectedIndex = findex;


                    // Only a drop list named units (in any case) drives the unit labels. If
                    // several exist, each gets the handler, but only the last one is remembered
                    // for the initial call.
                    if (name.ToLower().CompareTo("units") == 0)
                    {

                        eventhandler =new EventHandler(UnitsChanged);


                        combo.SelectedIndexChanged += eventhandler;


                        selectedUnitX = combo;

                    }

                    datafield = combo;

                    Controls.Add(combo);
                }

                if (type.ToLower().CompareTo("string") == 0)
                {
                    //String

                    TextBox box = new TextBox();

                    box.Location = new Point(x+controlwidth+gapwidth, y);
                    box.Size = new Size(controlwidth2, rowheight);
                    box.Text = node.InnerText;

                    try
                    {
                        if (existingvalue != null)
                        {
                            box.Text = existingvalue.ToString();
                        }
                    }
                    catch
                    {
                    }


                    box.MaxLength = 256;

                    datafield = box;

                    // unitctrlx records the right edge of the input so that a unit label can be
                    // placed after it.
                    unitctrlx = box.Location.X + box.Size.Width;

                    Controls.Add(box);
                }

                if (type.ToLower().CompareTo("double") == 0)
                {
                    //Double

                    TextBox box = new TextBox();

                    box.Location = new Point(x+controlwidth+gapwidth, y);
                    box.Size = new Size(unitwidth, rowheight);
                    box.Text = node.InnerText;

                    try
                    {
                        if (existingvalue != null)
                        {
                            box.Text = existingvalue.ToString();
                        }
                    }
                    catch
                    {
                    }


                    box.MaxLength = 10;

                    datafield = box;

                    Controls.Add(box);


                    unitctrlx = box.Location.X + box.Size.Width;

                }

                if (type.ToLower().CompareTo("int") == 0)
                {
                    //Integer

                    TextBox box = new TextBox();

                    box.Location = new Point(x+controlwidth+gapwidth, y);
                    box.Size = new Size(unitwidth, rowheight);
                    box.Text = node.InnerText;

                    try
                    {
                        if (existingvalue != null)
                        {
                            box.Text = existingvalue.ToString();
                        }
                    }
                    catch
                    {
                    }

                    box.MaxLength = 10;

                    datafield = box;

                    unitctrlx = box.Location.X + box.Size.Width;

                    Controls.Add(box);


                }



                // The unit attribute names a kind of quantity such as weight or length. This
                // label's text is replaced by UpdateUnitFields when the units drop list's handler
                // runs; without a units drop list it keeps the text set here.
                if (unit.Length > 0)
                {
                    //Show units label

                    label = new Label();
                    label.Location = new Point(unitctrlx+gapwidth, y);
                    label.Size = new Size(unitwidth2, rowheight);
                    label.Text = "unit";
                    label.TextAlign = ContentAlignment.MiddleLeft;

                    Controls.Add(label);

                    unittype = unit;
                    unitctrl = label;

                }


                y += rowheight;

                y += ypadding;



                // Every list gets an entry for every row, nulls included, so their indexes stay
                // aligned.
                _unittypes.Add(unittype);
                _mapnames.Add(mapname);
                _datafields.Add(datafield);
                _datatypes.Add(datatype);
                _unitctrls.Add(unitctrl);
                _descs.Add(desc);

            }

            #endregion


            y += ypadding;

            y += ypadding;

            //Move buttons
            buttonQuit.Location = new Point(buttonQuit.Location.X, y);
            buttonBack.Location = new Point(buttonBack.Location.X,  y);
            buttonNext.Location = new Point(buttonNext.Location.X, y);
            labelError.Location = new Point(labelError.Location.X,  y);


            // bordersize is the client height minus the window height, a negative number, so the
            // new client height is y plus the client height the form had before. For example, with
            // y at 116 and a previous client height of 85, the client area becomes 201 pixels high
            // and the buttons sit at 116.
            int bordersize = ClientSize.Height - Size.Height;

            Size = new Size(Size.Width, y + Size.Height + bordersize);



            // Runs the units handler once so the unit labels show names for the initially selected
            // mode rather than their initial text.
            if (selectedUnitX!=null && eventhandler!=null)
            {
               eventhandler(selectedUnitX, null);
            }


        }
        catch (Exception)
        {
            labelError.Visible = true;
        }

    }


    private  enum UnitMode{Metric,English};

    /// <summary>
    /// Maps the selected text of the units drop list to a mode, then relabels the unit fields:
    /// 'metric' in any case gives Metric and anything else gives English. A selection index of -1
    /// makes the item lookup throw; the empty catch swallows it and the labels stay as they were.
    /// </summary>
    private void UnitsChanged(object sender, System.EventArgs e)
    {
       try
       {

           ComboBox combo=(ComboBox)sender;

           int index = combo.SelectedIndex;

           string value = (string)combo.Items[index];


           UnitMode unitmode = UnitMode.English;


           if (value.ToLower().CompareTo("english")==0)
           {
               unitmode = UnitMode.English;
           }

           if (value.ToLower().CompareTo("metric")==0)
           {
               unitmode = UnitMode.Metric;
           }



           UpdateUnitFields(unitmode);

       }
       catch
       {
       }
    }






    /// <summary>
    /// Rewrites each unit label from its row's kind and the mode: weight gives lbs or kg, length
    /// gives feet or meters, volume gives cubic feet or cubic meters, and area gives sq feet or sq
    /// meters. Time gives hours in both modes, and any other kind shows the kind text itself.
    /// </summary>
    private void UpdateUnitFields(UnitMode unitmode)
    {
        for (int i = 0; i < _unitctrls.Count; i++)
        {
            if (_unitctrls[i]!=null)
            {
                string _unittype = (string)_unittypes[i];

                string newunit = (string)_unittypes[i];

                Label unitctrl= (Label)_unitctrls[i];


                if (_unittype.ToLower().CompareTo("weight")==0)
                {
                    if (unitmode == UnitMode.English)
                    {
                        newunit = "lbs";
                    }
                    if (unitmode == UnitMode.Metric)
                    {
                        newunit = "kg";
                    }
                }

                if (_unittype.ToLower().CompareTo("length")==0)
                {
                    if (unitmode == UnitMode.English)
                    {
                        newunit = "feet";
                    }
                    if (unitmode == UnitMode.Metric)
                    {
                        newunit = "meters";
                    }
                }

                if (_unittype.ToLower().CompareTo("volume")==0)
                {
                    if (unitmode == UnitMode.English)
                    {
                        newunit = "cubic feet";
                    }
                    if (unitmode == UnitMode.Metric)
                    {
                        newunit = "cubic meters";
                    }
                }

                if (_unittype.ToLower().CompareTo("area")==0)
                {
                    if (unitmode == UnitMode.English)
                    {
                        newunit = "sq feet";
                    }
                    if (unitmode == UnitMode.Metric)
                    {
                        newunit = "sq meters";
                    }
                }


                if (_unittype.ToLower().CompareTo("time")==0)
                {
                    newunit = "hours";
                }


                unitctrl.Text = newunit;
            }

        }
    }



    /// <summary>
    /// Reads each row's control by index and appends a data element with the row's name, type and
    /// current unit label text. For example, a double row named volume with text 12.5 and unit
    /// label 'cubic feet' gives &lt;data name="volume" type="double" unit="cubic
    /// feet"&gt;12.5&lt;/data&gt;. Values that parse are also written to ExperimentRegistry, so
    /// they reappear the next time the form is built. Returns an empty string if anything outside
    /// the per-row handlers throws.
    /// </summary>
    public string ExtractData()
    {

        try
        {

            //String the result in XML

            string result = "<experimentsettings>";


            for (int i = 0; i < _datatypes.Count; i++)
            {
                string datatype = (string)_datatypes[i];
                string desc = (string)_descs[i];
                string mapname = (string) _mapnames[i];

                string unit="";

                // _unitctrls holds null for rows without a unit. Casting null succeeds, the null
                // check skips it, and the unit attribute stays empty.
                try
                {
                    Label unitctrl= (Label)_unitctrls[i];
                    if (unitctrl!=null)
                    {
                        unit = unitctrl.Text;
                    }
                }
                catch{}

                string resultstring=null;

                try
                {

                    if (datatype.ToLower().CompareTo("string")==0)
                    {
                        TextBox t = (TextBox)_datafields[i];

                        resultstring = t.Text;

                        ExperimentRegistry.WriteItem(mapname, resultstring);

                    }

                    if (datatype.ToLower().CompareTo("droplist")==0)
                    {
                        ComboBox t=(ComboBox)_datafields[i];

                        int currindex  = t.SelectedIndex;

                        // With no selection, the row's content becomes a message wrapped in '!'
                        // characters and nothing is written to the registry.
                        if (currindex<0)
                        {
                            resultstring="!Nothing was selected for '"+desc+"'!";
                        }
                        else
                        {

                            string finalstring = (string)t.Items[currindex];

                            resultstring  = finalstring;

                            ExperimentRegistry.WriteItem(mapname, resultstring);
                        }


                        // Drop list rows are reported as type string. Because datatype is
                        // reassigned here, the int and double checks below cannot match this row.
                        datatype = "string";

                    }




                    if (datatype.ToLower().CompareTo("int")==0)
                    {
                        TextBox t = (TextBox) _datafields[i];

                        resultstring = t.Text;

                        // Empty numeric text is neither parsed nor stored, but the row still
                        // produces a data element with empty content. Text that fails to parse,
                        // such as '12a' or an int out of range, jumps to the catch.
                        if (resultstring.Length > 0)
                        {
                            int x = int.Parse(resultstring);

                            ExperimentRegistry.WriteItem(mapname, x);
                        }


                        //Parse to confirm that we have real number
                    }

                    if (datatype.ToLower().CompareTo("double")==0)
                    {
                        TextBox t = (TextBox) _datafields[i];

                        resultstring = t.Text;


                        if (resultstring.Length > 0)
                        {
                            double x = double.Parse(resultstring);

                            ExperimentRegistry.WriteItem(mapname, x);

                        }


                    }

                }
                catch
                {
                    // Any exception in the typed handlers above, including a control of an
                    // unexpected type, replaces the content with this message. The row is still
                    // emitted.
                    resultstring = "!A number was expected in '" + desc + "'!";
                }

                // resultstring stays null only for types that no branch above handles, such as
                // text, so those rows are left out.
                if (resultstring != null)
                {
                    result += "<data name=\"";
                    result += mapname;
                    result += "\" type=\"";
                    result += datatype;
                    result += "\" ";

                    result += "unit=\"";
                    result += unit;
                    result += "\">";

                    result += System.Security.SecurityElement.Escape(resultstring);


                    result += "</data>";
                }

            }

            result += "</experimentsettings>";
            return result;
        }
        catch (System.Exception)
        {
            return "";
        }
    }





    #endregion



    /// <summary>
    /// ExtractData and the experiment's validation run on every click. If any messages come back,
    /// the form lists them and stays open; otherwise DialogResult Yes closes the modal dialog for
    /// the caller to act on. Registry values written by ExtractData remain even when validation
    /// fails.
    /// </summary>
    private void buttonNext_Click(object sender, System.EventArgs e)
    {
        string data = ExtractData();

        StringCollection validation = _experiment.ValidateAndExtractUserInput(data);

        if (validation.Count > 0)
        {
            string errors = "There were errors in your input. Please correct them before proceeding.\n";

            foreach (string error in validation)
            {
                errors += error;
                errors += "\n";
            }

            MessageBox.Show(errors, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error);

            return;
        }


        DialogResult = DialogResult.Yes;
    }




    protected override void Dispose(bool disposing)
    {
        if (disposing && (components!=null))
        {
            components.Dispose();
        }
        base.Dispose(disposing);
    }

    #region Windows Form Designer generated code
    private void InitializeComponent()
    {
        this.buttonQuit = new System.Windows.Forms.Button();
        this.labelError = new System.Windows.Forms.Label();
        this.buttonBack = new System.Windows.Forms.Button();
        this.buttonNext = new System.Windows.Forms.Button();
        this.SuspendLayout();
        // 
        // buttonQuit
        // 
        this.buttonQuit.DialogResult = System.Windows.Forms.DialogResult.Cancel;
        this.buttonQuit.Location = new System.Drawing.Point(17, 17);
        this.buttonQuit.Margin = new System.Windows.Forms.Padding(4);
        this.buttonQuit.Name = "buttonQuit";
        this.buttonQuit.Size = new System.Drawing.Size(100, 28);
        this.buttonQuit.TabIndex = 0;
        this.buttonQuit.Text = "Quit";
        this.buttonQuit.UseVisualStyleBackColor = true;
        // 
        // labelError
        // 
        this.labelError.AutoSize = true;
        this.labelError.ForeColor = System.Drawing.Color.Red;
        this.labelError.Location = new System.Drawing.Point(125, 23);
        this.labelError.Margin = new System.Windows.Forms.Padding(4, 0, 4, 0);
        this.labelError.Name = "labelError";
        this.labelError.Size = new System.Drawing.Size(197, 17);
        this.labelError.TabIndex = 1;
        this.labelError.Text = "There is an error on this form.";
        // 
        // buttonBack
        // 
        this.buttonBack.DialogResult = System.Windows.Forms.DialogResult.No;
        this.buttonBack.Location = new System.Drawing.Point(588, 17);
        this.buttonBack.Margin = new System.Windows.Forms.Padding(4);
        this.buttonBack.Name = "buttonBack";
        this.buttonBack.Size = new System.Drawing.Size(100, 28);
        this.buttonBack.TabIndex = 2;
        this.buttonBack.Text = "<< Back ";
        this.buttonBack.UseVisualStyleBackColor = true;

        // 
        // buttonNext
        // 
        this.buttonNext.Location = new System.Drawing.Point(701, 17);
        this.buttonNext.Margin = new System.Windows.Forms.Padding(4);
        this.buttonNext.Name = "buttonNext";
        this.buttonNext.Size = new System.Drawing.Size(100, 28);
        this.buttonNext.TabIndex = 3;
        this.buttonNext.Text = "Next >>";
        this.buttonNext.UseVisualStyleBackColor = true;
        this.buttonNext.Click += new System.EventHandler(this.buttonNext_Click);
        // 
        // GenericExperimentWizard
        // 
        this.AutoScaleDimensions = new System.Drawing.SizeF(8F, 16F);
        this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
        this.ClientSize = new System.Drawing.Size(816, 85);
        this.ControlBox = false;
        this.Controls.Add(this.buttonNext);
        this.Controls.Add(this.buttonBack);
        this.Controls.Add(this.labelError);
        this.Controls.Add(this.buttonQuit);
        this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
        this.Margin = new System.Windows.Forms.Padding(4);
        this.MaximizeBox = false;
        this.MinimizeBox = false;
        this.Name = "GenericExperimentWizard";
        this.Text = "Input";
        this.ResumeLayout(false);
        this.PerformLayout();

    }
    #endregion

}
}
