Imports System
Imports System.Resources
Imports org.bralano.util
Imports org.bralano.excep

Namespace bralano.client

  ''' <summary>
  ''' XClientResx class allows for access to client resources.
  ''' This should be the only class that refers to the physical strings stored in the resource
  ''' file. Throughout the code, in order to make the code language-neutral, you should refer
  ''' to resources via labels and therefore only constants from XResx are allowed (instead of
  ''' literal strings).
  ''' </summary>
  public class XClientResx
    inherits XResx

    ''' <summary>
    ''' Binding to resource file containing all the language specific user interface
    ''' elements. This has to be properly initialized to any resource file that has to
    ''' be loaded on the client side.
    ''' </summary>
    private shared resMgr as ResourceManager = XResx.initMgr("client")

    ''' <summary>
    ''' Returns the resource string corresponding to a given label
    ''' </summary>
    ''' <param name="label">the label of the string to retrieve (use some constant defined in XResx)
    ''' </param>
    ''' <returns>
    ''' The localized string corresponding to this resource.
    ''' </returns>
    ''' <exception cref='XConfigErrorException'>If cannot retrieve resource (it's a configuration error
    ''' since wrong labels should not exist)</exception>
    public shared function getString(label as String) as String
      ' Any failure in the lookup is logged and rethrown as XConfigErrorException with the
      ' original exception inside, so callers only ever see that one type from this method.
      try
        dim value as String = resMgr.GetString(label)
        ' GetString gives nothing for a label missing from the resources.
        if value is nothing then throw new MissingManifestResourceException(label)
        return value
      catch ex as Exception
        ' The label is written to the log here because the thrown message does not carry it.
        XSysLog.writeLn(TraceLevel.Error, "Failed to retrieve resource: " & label)
        throw new XConfigErrorException("Failed to retrieve resource.", ex)
      end try
    end function

  end class

end namespace
