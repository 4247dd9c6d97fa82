namespace com.PrineRex.Utilities
{
  /// <summary>
  /// A form that can receive the shared menu commands and scripted commands.
  /// </summary>
  public interface IWSPCForm
  {
    ErrorLogger Logger { get; }

    void DoPrint();
    void DoCopy();
    void DoExport();
    void DoAttachPhoto();
    void DoAutoStats();

    void Execute(string cmd);

  }
}
