''' <summary>
''' The contract between the Process Manager service and its tasks. A request's FunctionName names
''' its task class in full, e.g. "SELRENORTasks.CTestTask" (CRequestBuilder writes these names): the
''' service looks that name up in this assembly, creates the class through its public constructor
''' without arguments and calls Run once, on one of its worker threads. A new task is a public class
''' of this library that implements ITask, named as its CRequestBuilder factory names it.
''' </summary>
Public Interface ITask

    ''' <summary>
    ''' Runs one request. The task reads clsRequest.Parameters in the order its CRequestBuilder
    ''' factory added them and puts its answer into clsRequest.Results (empty when Run starts), which
    ''' the client reads through CProcessStatus. clsAgency is the request's agency (DatabaseProxy: the
    ''' agency database). clsNotify.UpdateStatus stores a status text the client can read while the
    ''' task runs; a long task checks clsNotify.AbortRequests and returns early once it is above 0.
    ''' Returning ends the request in Success with the last status text, or in Aborted when an abort
    ''' was asked; an exception ends it in Error with the exception's message, and an
    ''' AccessViolationException also leaves the worker Crashed.
    ''' </summary>
    Sub Run(ByVal clsRequest As CRequest, ByVal clsAgency As CAgency, ByVal clsNotify As ITaskStatusNotify)

End Interface
