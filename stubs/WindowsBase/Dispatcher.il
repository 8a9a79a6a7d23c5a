    // Stand-in for WPF's WindowsBase for test runs under Mono: Mono's own WindowsBase, whose
    // Dispatcher.Invoke never returns to a caller on another thread and whose BeginInvoke with an
    // argument array is not implemented, and which lacks the Invoke overloads of .NET 4.5. build.sh
    // renames Mono's versions of these methods (Mono...) and adds the ones below: Invoke runs the
    // delegate at once on the dispatcher's own thread, else queues it (as BeginInvoke(priority,
    // method[, arg]) does) and waits until it has run; an argument array gives the first argument
    // only. With no priority given, work runs at Normal priority.
    .method private hidebysig instance class System.Windows.Threading.DispatcherOperation QueueCall (valuetype System.Windows.Threading.DispatcherPriority priority, class [mscorlib]System.Delegate 'method', object[] args) cil managed
    {
        .maxstack 5
        ldarg.3
        brfalse NONE
        ldarg.3
        ldlen
        conv.i4
        brfalse NONE
        ldarg.0
        ldarg.1
        ldarg.2
        ldarg.3
        ldc.i4.0
        ldelem.ref
        call instance class System.Windows.Threading.DispatcherOperation System.Windows.Threading.Dispatcher::BeginInvoke(valuetype System.Windows.Threading.DispatcherPriority, class [mscorlib]System.Delegate, object)
        ret
    NONE:
        ldarg.0
        ldarg.1
        ldarg.2
        call instance class System.Windows.Threading.DispatcherOperation System.Windows.Threading.Dispatcher::BeginInvoke(valuetype System.Windows.Threading.DispatcherPriority, class [mscorlib]System.Delegate)
        ret
    }
    .method private hidebysig instance object CallAndWait (valuetype System.Windows.Threading.DispatcherPriority priority, class [mscorlib]System.Delegate 'method', object[] args) cil managed
    {
        .maxstack 4
        .locals init (class System.Windows.Threading.DispatcherOperation V_0)
        ldarg.0
        call instance bool System.Windows.Threading.Dispatcher::CheckAccess()
        brfalse QUEUE
        ldarg.2
        ldarg.3
        callvirt instance object [mscorlib]System.Delegate::DynamicInvoke(object[])
        ret
    QUEUE:
        ldarg.0
        ldarg.1
        ldarg.2
        ldarg.3
        call instance class System.Windows.Threading.DispatcherOperation System.Windows.Threading.Dispatcher::QueueCall(valuetype System.Windows.Threading.DispatcherPriority, class [mscorlib]System.Delegate, object[])
        stloc.0
    WAIT:
        ldloc.0
        callvirt instance valuetype System.Windows.Threading.DispatcherOperationStatus System.Windows.Threading.DispatcherOperation::get_Status()
        ldc.i4.2
        beq DONE
        ldloc.0
        callvirt instance valuetype System.Windows.Threading.DispatcherOperationStatus System.Windows.Threading.DispatcherOperation::get_Status()
        ldc.i4.1
        beq DONE
        ldc.i4.1
        call void [mscorlib]System.Threading.Thread::Sleep(int32)
        br WAIT
    DONE:
        ldloc.0
        callvirt instance object System.Windows.Threading.DispatcherOperation::get_Result()
        ret
    }
    .method public hidebysig instance default object Invoke (class [mscorlib]System.Delegate 'method', object[] args) cil managed
    {
        .maxstack 4
        ldarg.0
        ldc.i4.s 9
        ldarg.1
        ldarg.2
        call instance object System.Windows.Threading.Dispatcher::CallAndWait(valuetype System.Windows.Threading.DispatcherPriority, class [mscorlib]System.Delegate, object[])
        ret
    }
    .method public hidebysig instance default object Invoke (class [mscorlib]System.Delegate 'method', valuetype System.Windows.Threading.DispatcherPriority priority, object[] args) cil managed
    {
        .maxstack 4
        ldarg.0
        ldarg.2
        ldarg.1
        ldarg.3
        call instance object System.Windows.Threading.Dispatcher::CallAndWait(valuetype System.Windows.Threading.DispatcherPriority, class [mscorlib]System.Delegate, object[])
        ret
    }
    .method public hidebysig instance default object Invoke (valuetype System.Windows.Threading.DispatcherPriority priority, class [mscorlib]System.Delegate 'method') cil managed
    {
        .maxstack 4
        ldarg.0
        ldarg.1
        ldarg.2
        ldnull
        call instance object System.Windows.Threading.Dispatcher::CallAndWait(valuetype System.Windows.Threading.DispatcherPriority, class [mscorlib]System.Delegate, object[])
        ret
    }
    .method public hidebysig instance default object Invoke (valuetype System.Windows.Threading.DispatcherPriority priority, class [mscorlib]System.Delegate 'method', object arg) cil managed
    {
        .maxstack 6
        ldarg.0
        ldarg.1
        ldarg.2
        ldc.i4.1
        newarr [mscorlib]System.Object
        dup
        ldc.i4.0
        ldarg.3
        stelem.ref
        call instance object System.Windows.Threading.Dispatcher::CallAndWait(valuetype System.Windows.Threading.DispatcherPriority, class [mscorlib]System.Delegate, object[])
        ret
    }
    .method public hidebysig instance default void Invoke (class [mscorlib]System.Action callback) cil managed
    {
        .maxstack 4
        ldarg.0
        ldc.i4.s 9
        ldarg.1
        ldnull
        call instance object System.Windows.Threading.Dispatcher::CallAndWait(valuetype System.Windows.Threading.DispatcherPriority, class [mscorlib]System.Delegate, object[])
        pop
        ret
    }
    .method public hidebysig instance default void Invoke (class [mscorlib]System.Action callback, valuetype System.Windows.Threading.DispatcherPriority priority) cil managed
    {
        .maxstack 4
        ldarg.0
        ldarg.2
        ldarg.1
        ldnull
        call instance object System.Windows.Threading.Dispatcher::CallAndWait(valuetype System.Windows.Threading.DispatcherPriority, class [mscorlib]System.Delegate, object[])
        pop
        ret
    }
    .method public hidebysig instance default !!TResult Invoke<TResult> (class [mscorlib]System.Func`1<!!TResult> callback) cil managed
    {
        .maxstack 4
        ldarg.0
        ldc.i4.s 9
        ldarg.1
        ldnull
        call instance object System.Windows.Threading.Dispatcher::CallAndWait(valuetype System.Windows.Threading.DispatcherPriority, class [mscorlib]System.Delegate, object[])
        unbox.any !!TResult
        ret
    }
    .method public hidebysig instance default class System.Windows.Threading.DispatcherOperation BeginInvoke (class [mscorlib]System.Delegate 'method', object[] args) cil managed
    {
        .maxstack 4
        ldarg.0
        ldc.i4.s 9
        ldarg.1
        ldarg.2
        call instance class System.Windows.Threading.DispatcherOperation System.Windows.Threading.Dispatcher::QueueCall(valuetype System.Windows.Threading.DispatcherPriority, class [mscorlib]System.Delegate, object[])
        ret
    }
    .method public hidebysig instance default class System.Windows.Threading.DispatcherOperation BeginInvoke (class [mscorlib]System.Delegate 'method', valuetype System.Windows.Threading.DispatcherPriority priority, object[] args) cil managed
    {
        .maxstack 4
        ldarg.0
        ldarg.2
        ldarg.1
        ldarg.3
        call instance class System.Windows.Threading.DispatcherOperation System.Windows.Threading.Dispatcher::QueueCall(valuetype System.Windows.Threading.DispatcherPriority, class [mscorlib]System.Delegate, object[])
        ret
    }
