#!/bin/sh
# Stand-in for WPF's WindowsBase for test runs under Mono (see Dispatcher.il): disassembles Mono's
# WindowsBase, renames the Dispatcher methods Dispatcher.il replaces, adds its methods to the
# Dispatcher class, makes Freezable.Freeze (not implemented in Mono) leave the object as it is, and
# assembles the result. Usage: build.sh <Mono's WindowsBase.dll> <output folder>
set -e
here=$(dirname "$0")
mkdir -p "$2"
monodis "$1" > "$2/Mono.il"
sed -e "s/default object Invoke (class \[mscorlib\]System.Delegate 'method', object\[\] args)/default object MonoInvoke (class [mscorlib]System.Delegate 'method', object[] args)/" \
    -e "s/default object Invoke (class \[mscorlib\]System.Delegate 'method', valuetype System.Windows.Threading.DispatcherPriority priority, object\[\] args)/default object MonoInvoke (class [mscorlib]System.Delegate 'method', valuetype System.Windows.Threading.DispatcherPriority priority, object[] args)/" \
    -e "s/default object Invoke (valuetype System.Windows.Threading.DispatcherPriority priority, class \[mscorlib\]System.Delegate 'method')/default object MonoInvoke (valuetype System.Windows.Threading.DispatcherPriority priority, class [mscorlib]System.Delegate 'method')/" \
    -e "s/default object Invoke (valuetype System.Windows.Threading.DispatcherPriority priority, class \[mscorlib\]System.Delegate 'method', object arg)/default object MonoInvoke (valuetype System.Windows.Threading.DispatcherPriority priority, class [mscorlib]System.Delegate 'method', object arg)/" \
    -e "s/DispatcherOperation BeginInvoke (class \[mscorlib\]System.Delegate 'method', object\[\] args)/DispatcherOperation MonoBeginInvoke (class [mscorlib]System.Delegate 'method', object[] args)/" \
    -e "s/DispatcherOperation BeginInvoke (class \[mscorlib\]System.Delegate 'method', valuetype System.Windows.Threading.DispatcherPriority priority, object\[\] args)/DispatcherOperation MonoBeginInvoke (class [mscorlib]System.Delegate 'method', valuetype System.Windows.Threading.DispatcherPriority priority, object[] args)/" \
    "$2/Mono.il" > "$2/Renamed.il"
perl -0pi -e "s/(instance default void Freeze \(\)  cil managed\s*\{[^}]*?)IL_0000:  newobj instance void class \[mscorlib\]System.NotImplementedException::'.ctor'\(\)\s*IL_0005:  throw/\$1IL_0000:  ret/" "$2/Renamed.il"
awk 'FNR==NR { added = added $0 "\n"; next } /end of class System.Windows.Threading.Dispatcher$/ { printf "%s", added } { print }' \
    "$here/Dispatcher.il" "$2/Renamed.il" > "$2/WindowsBase.il"
ilasm /dll /quiet /output:"$2/WindowsBase.dll" "$2/WindowsBase.il"
