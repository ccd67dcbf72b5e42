' Stand-in for lp_solve 5.1's COM class, which can't be had here. Each member hands on to lp_solve
' 5.5's C library (Debian package lp-solve, liblpsolve55.so), loaded from the folder given to Init.
' make_lp returns an Integer handle; the library's lprec pointers stay behind it. A ByRef Double
' argument is handed on as a pointer, so passing an array's element passes the array from there.

Namespace lpsolve51COM
    Public Class lpsolve51Class
        Private Const PRESOLVE_SENSDUALS As Integer = 1048576
        Private Shared libdir As String
        Private Shared library As IntPtr
        Private ReadOnly lps As New Dictionary(Of Integer, IntPtr)
        Private lastHandle As Integer

        Shared Sub New()
            NativeLibrary.SetDllImportResolver(GetType(lpsolve51Class).Assembly, AddressOf Resolve)
        End Sub

        Private Shared Function Resolve(ByVal name As String, ByVal assembly As Reflection.Assembly, ByVal path As DllImportSearchPath?) As IntPtr
            If library = IntPtr.Zero Then library = NativeLibrary.Load(IO.Path.Combine(libdir, "liblpsolve55.so"))
            Return library
        End Function

        Public Function Init(ByVal path As String) As Boolean
            libdir = path
            Return Resolve(Native.LIBNAME, Nothing, Nothing) <> IntPtr.Zero
        End Function

        Public Function make_lp(ByVal rows As Integer, ByVal columns As Integer) As Integer
            Dim lp As IntPtr = Native.make_lp(rows, columns)
            If lp = IntPtr.Zero Then Return 0
            ' This build starts at verbosity NORMAL and reports every solve on the console; the
            ' documented default, NEUTRAL, prints nothing.
            Native.set_verbose(lp, 0)
            lastHandle += 1
            lps(lastHandle) = lp
            Return lastHandle
        End Function

        Public Sub delete_lp(ByVal lp As Integer)
            Native.delete_lp(lps(lp))
            lps.Remove(lp)
        End Sub

        Public Function set_add_rowmode(ByVal lp As Integer, ByVal turnon As Boolean) As Boolean
            Return Native.set_add_rowmode(lps(lp), turnon)
        End Function

        Public Sub set_bb_rule(ByVal lp As Integer, ByVal bb_rule As Integer)
            Native.set_bb_rule(lps(lp), bb_rule)
        End Sub

        Public Function set_lp_name(ByVal lp As Integer, ByVal name As String) As Boolean
            Return Native.set_lp_name(lps(lp), name)
        End Function

        Public Function add_column(ByVal lp As Integer, ByRef column As Double) As Boolean
            Return Native.add_column(lps(lp), column)
        End Function

        Public Function set_col_name(ByVal lp As Integer, ByVal column As Integer, ByVal name As String) As Boolean
            Return Native.set_col_name(lps(lp), column, name)
        End Function

        ''' <summary>Setting it to a handle makes that problem a maximisation.</summary>
        Public WriteOnly Property maxim() As Integer
            Set(ByVal lp As Integer)
                Native.set_maxim(lps(lp))
            End Set
        End Property

        Public Function set_obj_fn(ByVal lp As Integer, ByRef row As Double) As Boolean
            Return Native.set_obj_fn(lps(lp), row)
        End Function

        Public Function set_bounds(ByVal lp As Integer, ByVal column As Integer, ByVal lower As Double, ByVal upper As Double) As Boolean
            Return Native.set_bounds(lps(lp), column, lower, upper)
        End Function

        Public Function add_constraint(ByVal lp As Integer, ByRef row As Double, ByVal constr_type As Integer, ByVal rh As Double) As Boolean
            Return Native.add_constraint(lps(lp), row, constr_type, rh)
        End Function

        Public Function set_row_name(ByVal lp As Integer, ByVal row As Integer, ByVal name As String) As Boolean
            Return Native.set_row_name(lps(lp), row, name)
        End Function

        Public Function set_outputfile(ByVal lp As Integer, ByVal filename As String) As Boolean
            Return Native.set_outputfile(lps(lp), filename)
        End Function

        Public Sub print_str(ByVal lp As Integer, ByVal str As String)
            Native.print_str(lps(lp), str)
        End Sub

        Public Sub print_lp(ByVal lp As Integer)
            Native.print_lp(lps(lp))
        End Sub

        ''' <summary>Asks for sensitivity analysis too, since the caller reads objective ranging.</summary>
        Public Function solve(ByVal lp As Integer) As Integer
            ' The sensitivity bit is ORed into the presolve mode already set, and the loop count
            ' is passed back unchanged, so other presolve options stay as they were; lp_solve's
            ' own solve changes no presolve setting.
            Native.set_presolve(lps(lp), Native.get_presolve(lps(lp)) Or PRESOLVE_SENSDUALS, Native.get_presolveloops(lps(lp)))
            Return Native.solve(lps(lp))
        End Function

        Public Function get_statustext(ByVal lp As Integer, ByVal statuscode As Integer) As String
            Return Marshal.PtrToStringAnsi(Native.get_statustext(lps(lp), statuscode))
        End Function

        Public Function get_objective(ByVal lp As Integer) As Double
            Return Native.get_objective(lps(lp))
        End Function

        Public Function get_Ncolumns(ByVal lp As Integer) As Integer
            Return Native.get_Ncolumns(lps(lp))
        End Function

        Public Function get_Nrows(ByVal lp As Integer) As Integer
            Return Native.get_Nrows(lps(lp))
        End Function

        Public Function get_variables(ByVal lp As Integer, ByRef var As Double) As Boolean
            Return Native.get_variables(lps(lp), var)
        End Function

        Public Function get_constraints(ByVal lp As Integer, ByRef constr As Double) As Boolean
            Return Native.get_constraints(lps(lp), constr)
        End Function

        Public Function get_sensitivity_obj(ByVal lp As Integer, ByRef objfrom As Double, ByRef objtill As Double) As Boolean
            Return Native.get_sensitivity_obj(lps(lp), objfrom, objtill)
        End Function

        Private NotInheritable Class Native
            Public Const LIBNAME As String = "lpsolve55"
            <DllImport(LIBNAME)> Public Shared Function make_lp(ByVal rows As Integer, ByVal columns As Integer) As IntPtr
            End Function
            <DllImport(LIBNAME)> Public Shared Sub set_verbose(ByVal lp As IntPtr, ByVal verbose As Integer)
            End Sub
            <DllImport(LIBNAME)> Public Shared Sub delete_lp(ByVal lp As IntPtr)
            End Sub
            <DllImport(LIBNAME)> Public Shared Function set_add_rowmode(ByVal lp As IntPtr, <MarshalAs(UnmanagedType.U1)> ByVal turnon As Boolean) As <MarshalAs(UnmanagedType.U1)> Boolean
            End Function
            <DllImport(LIBNAME)> Public Shared Sub set_bb_rule(ByVal lp As IntPtr, ByVal bb_rule As Integer)
            End Sub
            <DllImport(LIBNAME, CharSet:=CharSet.Ansi)> Public Shared Function set_lp_name(ByVal lp As IntPtr, ByVal name As String) As <MarshalAs(UnmanagedType.U1)> Boolean
            End Function
            <DllImport(LIBNAME)> Public Shared Function add_column(ByVal lp As IntPtr, ByRef column As Double) As <MarshalAs(UnmanagedType.U1)> Boolean
            End Function
            <DllImport(LIBNAME, CharSet:=CharSet.Ansi)> Public Shared Function set_col_name(ByVal lp As IntPtr, ByVal column As Integer, ByVal name As String) As <MarshalAs(UnmanagedType.U1)> Boolean
            End Function
            <DllImport(LIBNAME)> Public Shared Sub set_maxim(ByVal lp As IntPtr)
            End Sub
            <DllImport(LIBNAME)> Public Shared Function set_obj_fn(ByVal lp As IntPtr, ByRef row As Double) As <MarshalAs(UnmanagedType.U1)> Boolean
            End Function
            <DllImport(LIBNAME)> Public Shared Function set_bounds(ByVal lp As IntPtr, ByVal column As Integer, ByVal lower As Double, ByVal upper As Double) As <MarshalAs(UnmanagedType.U1)> Boolean
            End Function
            <DllImport(LIBNAME)> Public Shared Function add_constraint(ByVal lp As IntPtr, ByRef row As Double, ByVal constr_type As Integer, ByVal rh As Double) As <MarshalAs(UnmanagedType.U1)> Boolean
            End Function
            <DllImport(LIBNAME, CharSet:=CharSet.Ansi)> Public Shared Function set_row_name(ByVal lp As IntPtr, ByVal row As Integer, ByVal name As String) As <MarshalAs(UnmanagedType.U1)> Boolean
            End Function
            <DllImport(LIBNAME, CharSet:=CharSet.Ansi)> Public Shared Function set_outputfile(ByVal lp As IntPtr, ByVal filename As String) As <MarshalAs(UnmanagedType.U1)> Boolean
            End Function
            <DllImport(LIBNAME, CharSet:=CharSet.Ansi)> Public Shared Sub print_str(ByVal lp As IntPtr, ByVal str As String)
            End Sub
            <DllImport(LIBNAME)> Public Shared Sub print_lp(ByVal lp As IntPtr)
            End Sub
            <DllImport(LIBNAME)> Public Shared Function get_presolve(ByVal lp As IntPtr) As Integer
            End Function
            <DllImport(LIBNAME)> Public Shared Function get_presolveloops(ByVal lp As IntPtr) As Integer
            End Function
            <DllImport(LIBNAME)> Public Shared Sub set_presolve(ByVal lp As IntPtr, ByVal mode As Integer, ByVal maxloops As Integer)
            End Sub
            <DllImport(LIBNAME)> Public Shared Function solve(ByVal lp As IntPtr) As Integer
            End Function
            <DllImport(LIBNAME)> Public Shared Function get_statustext(ByVal lp As IntPtr, ByVal statuscode As Integer) As IntPtr
            End Function
            <DllImport(LIBNAME)> Public Shared Function get_objective(ByVal lp As IntPtr) As Double
            End Function
            <DllImport(LIBNAME)> Public Shared Function get_Ncolumns(ByVal lp As IntPtr) As Integer
            End Function
            <DllImport(LIBNAME)> Public Shared Function get_Nrows(ByVal lp As IntPtr) As Integer
            End Function
            <DllImport(LIBNAME)> Public Shared Function get_variables(ByVal lp As IntPtr, ByRef var As Double) As <MarshalAs(UnmanagedType.U1)> Boolean
            End Function
            <DllImport(LIBNAME)> Public Shared Function get_constraints(ByVal lp As IntPtr, ByRef constr As Double) As <MarshalAs(UnmanagedType.U1)> Boolean
            End Function
            <DllImport(LIBNAME)> Public Shared Function get_sensitivity_obj(ByVal lp As IntPtr, ByRef objfrom As Double, ByRef objtill As Double) As <MarshalAs(UnmanagedType.U1)> Boolean
            End Function
        End Class
    End Class
End Namespace
