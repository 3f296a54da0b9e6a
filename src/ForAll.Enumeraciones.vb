' Declares, inside the partial class ForAll, the shared enumerations for enrollment and
' pre-enrollment, calendar processes, subject kinds and states, authorizations and result codes.
' Each enum is nested, so callers write ForAll.NAME. A member with no explicit value is the
' previous value plus one, and the first member is zero when it has no value, so numbers depend on
' declaration order. Several enums share names with different numbers, so converting one enum to
' another by its integer does not keep the meaning.
Imports System.Data.SqlClient


Partial Public Class ForAll

    ''' <summary>
    ''' The values 0 to 3 are explicit, so NINGUNO is also what an unassigned variable of this type
    ''' holds.
    ''' </summary>
    Public Enum TIPO_PERIODO_PREINSCRIPCION
        NINGUNO = 0
        AUTORIZAR = 1
        SOLICITAR = 2
        VISUALIZAR = 3
    End Enum

    Public Enum TAB_REQU_NIV_10
        MAT_FALTAN_LLEVAR
        MAT_REPROBADAS
        SS_LIBERADO
        PP_LIBERADA
        MAT_APROBADAS_KARDEX
        MAT_PRE_NIVEL_9
        NUM_MAT_PLAN_NIVEL_9
        MATERIAS_PLAN_
        CLAVES_MATERIAS_APROB
        CLAVES_MATERIAS_PRE_NIV_9
    End Enum

    ''' <summary>
    ''' The twenty members are numbered by position, from CARRERA at 0 to ELECT_PROFUN at 19, so
    ''' reordering them changes every stored integer.
    ''' </summary>
    Public Enum DS_ALUMNO
        CARRERA
        MAT_PLAN
        DAT_FACULT
        DAT_PLAN
        MAT_OBLIG
        MAT_OPTA
        PLANESXCARRERA
        DIB_PLAN
        AREAS
        MATERIAS_2SD
        NIVEL_SS
        DIB_ENCABEZADOS
        DIB_NIVELES
        NIVEL_SSS
        NIVEL_INI_PLAN
        DEPARTAMENTOS
        ID_NIVEL_CORTE
        ELECT_COMPLEM
        AREAXDPTO
        ELECT_PROFUN
    End Enum

    Public Enum APLICACION
        Dll_Todos = 0
        Dll_Autentica = 1
        Win_Inscrip = 2
        Win_Autentica = 3
    End Enum

    ''' <summary>
    ''' Cambio_de_Grupo is 4 here, but CAMBIO_GRUPO is 1 in INSCRIPCIONES_AUTORIZACIONES, so these
    ''' two enums cannot be cast into each other.
    ''' </summary>
    Public Enum ASUNTOS
        Sin_Asignar = 0
        Alta_Materia = 1
        Alta_Materia_cambiar_capacidad = 2
        Baja_Materia = 3
        Cambio_de_Grupo = 4
        Preinscripcion = 5
        Quitar_SD = 6
        Baja_Preinscripcion = 7
        Cambio_Electiva = 8
    End Enum

    ''' <summary>
    ''' LUNES is 0 and DOMINGO is 6, unlike System.DayOfWeek where Sunday is 0. A DayOfWeek value
    ''' needs (value + 6) Mod 7 to name the same day: Monday 1 gives 0 (LUNES), and Sunday 0 gives 6
    ''' (DOMINGO).
    ''' </summary>
    Public Enum DIAS
        LUNES = 0
        MARTES
        MIERCOLES
        JUEVES
        VIERNES
        SABADO
        DOMINGO
    End Enum

    Public Enum EDOBUSCAPRE
        PREINSCRITA = 0
        NOPREINSCRITA
    End Enum

    ''' <summary>
    ''' SIETE starts at 0, so the hour named by each member is its value plus seven: CATORCE is 7
    ''' and VEINTIUNA is 14.
    ''' </summary>
    Public Enum HORAS
        SIETE = 0
        OCHO
        NUEVE
        DIEZ
        ONCE
        DOCE
        TRECE
        CATORCE
        QUINCE
        DIESYSEIS
        DIESYSIETE
        DIESYOCHO
        DIESYNUEVE
        VEINTE
        VEINTIUNA
    End Enum

    ''' <summary>
    ''' CASO_RECEPTOR_COMPLETO and CASO_JUBILADO follow EQUIVALENCIA (5) without values, so they are
    ''' 6 and 7.
    ''' </summary>
    Public Enum OPCION_PREINSCRIPCION
        NO_APLICA = 0
        NORMAL = 1
        CLAVE_PLAN = 2
        REVALIDACION = 3
        CASO_RECEPTOR_AMBOS = 4
        EQUIVALENCIA = 5
        CASO_RECEPTOR_COMPLETO
        CASO_JUBILADO
    End Enum

    ''' <summary>
    ''' Values jump from PASANTE (5) to ACREDITACION (12), and the unvalued NIVELACION becomes 14.
    ''' </summary>
    Public Enum TIPOEXAMEN
        DESCONOCIDO = 0
        ORDINARIO = 1
        EXTRA = 2
        TITULO = 3
        REGU = 4
        PASANTE = 5
        ACREDITACION = 12
        DOC_OFICIAL = 13
        NIVELACION
    End Enum

    ''' <summary>
    ''' There is no zero member, so a default-initialized variable holds 0, which matches no name.
    ''' </summary>
    Public Enum TIPOGRUPO
        coordinador = 1
        supervisor = 2
        otro = 3
    End Enum

    Public Enum EDO_INSCRIPCION
        SOLICITA_ALTA
        INSCRITA
        SOLICITA_BAJA
        DESCONOCIDO
    End Enum
    ''' <summary>
    ''' Here BAJAS is 1 and ALTAS is 2, the reverse of PROCESO_CALENDARIO and TIPOS_PROCESOS. The
    ''' unvalued members run from 3 (PREINS_NORM) to 8 (PREINS_EXTR).
    ''' </summary>
    Public Enum PRIMER_PROCESO_CALENDARIO
        BAJAS = 1
        ALTAS = 2
        PREINS_NORM
        PREINS_EXT
        INSC_NORM
        INSC_EXTE
        INSC_EXTR
        PREINS_EXTR

        ''' <summary>
        ''' NADA comes after the others but is set explicitly to 0, so it does not shift the
        ''' numbering above it.
        ''' </summary>
        NADA = 0

        ''' <summary>
        ''' 35, 36 and 39 match the DUI members of the same names in PROCESO_CALENDARIO and
        ''' TIPOS_PROCESOS.
        ''' </summary>
        ALTAS_DUI = 35
        BAJAS_DUI = 36

        ALTAS_BAJAS_DUI = 39
    End Enum

    ''' <summary>
    ''' [ERROR] needs brackets because Error is a Visual Basic keyword. It is 0, and the members run
    ''' to CORTE_NIVEL_7_FEPZH at 5.
    ''' </summary>
    Public Enum CASOS_2013
        [ERROR]
        TODO_BIEN
        EXCEDE_LIM_MATERIAS
        QUIERE_ADELANTAR
        REQUISITO_TODAS_NIVEL
        CORTE_NIVEL_7_FEPZH
    End Enum

    ''' <summary>
    ''' EXAMEN_ADM starts at 1, so the rest are 2 through 7 and 0 has no name.
    ''' </summary>
    Public Enum TINGRESO
        EXAMEN_ADM = 1
        CAMBIO_CARRERA_I
        CAMBIO_CARRERA_U
        CAMBIO_UNIV
        INTERCAMBIO
        MOVILIDAD_JALVIVIO
        CAMBIO_PLAN
    End Enum

    Public Enum PROCESOMATERIA
        NADA
        INSERTA
        ELIMINA
    End Enum

    ''' <summary>
    ''' Values are grouped by tens: 10s for the OBLI_ members without TAL, 20s for OPTA_, 30 to 34
    ''' for the _TAL members, and 40, 50, 51, 60 and 70 for the electives. Each unvalued member is
    ''' the previous one plus one, for example OBLI_COM is 11.
    ''' </summary>
    Public Enum TIPOMATERIAS
        'obliga comun
        OBLI_NCO = 10
        OBLI_COM
        OPTA_NCO = 20
        OPTA_COM
        OBLI_TAL = 30
        OBLI_COM_TAL
        OBLI_IND_TAL
        OPTA_COM_TAL
        OPTA_IND_TAL

        ''' <summary>
        ''' NO_VALIDO sits between groups but is explicitly 0, so the electives after it keep their
        ''' own explicit values.
        ''' </summary>
        NO_VALIDO = 0

        'electivas
        ELEC_COMPL_NCO = 40
        ELEC_COMPL_OPC_NCO = 50
        ELEC_COMPL_OPC_COM = 51
        ELEC_LIBRE_NCO = 60
        ELEC_PROFUND_NCO = 70
    End Enum

    ''' <summary>
    ''' Implicit values run from NADA 0 to SERVICIO_SOCIAL 12. Position 5 is SOLICITUD here but
    ''' ALTAS_BAJAS in TIPOS_PROCESOS, so the two enums agree by number on only some members.
    ''' </summary>
    Public Enum PROCESO_CALENDARIO
        NADA        'no especificado

        ALTAS
        BAJAS
        PAGOS
        SOLICITUDES
        SOLICITUD
        APLICACION
        AUTORIZACION
        VISUALIZACION
        HOJA_INSCRIPCION
        SOLICITUD_EXTEMPORANEAS
        SOLICITUD_EXTRAORDINARIAS
        SERVICIO_SOCIAL

        ''' <summary>
        ''' BAJAS_DUI takes 36 from the 35 before it, and 37 and 38 are left unnamed.
        ''' </summary>
        ALTAS_DUI = 35
        BAJAS_DUI

        ALTAS_BAJAS_DUI = 39
    End Enum
    Public Enum LMATERIAS
        INSCRITAS = 0
        REQUISITO
        REQ_TALLER
        REVALIDADAS
        SIGUIENTES
        TODAS 'para estadisticas la utilizo (no borrar)
        PRE_INSCRITAS
        PRE_INSCRITASxSESION
        ELECTIVASXOPCION
        MATERIASBAJAS
        LPREINSCRITAS
        PREINSCRITAS_ENCONTRADA
        RELACION_MATERIAS_ULTIMO_CICLO
    End Enum


    ''' <summary>
    ''' DESCONOCIDO is -1, so ALUMNO becomes 0 and is the default of a new variable, and
    ''' PROCESAR_AUTORIZACION is 4.
    ''' </summary>
    Public Enum USUARIOS
        DESCONOCIDO = -1
        ALUMNO
        COORDINADOR
        COMPUTACION
        SOLICITAR_AUTORIZACION
        PROCESAR_AUTORIZACION
    End Enum

    Public Enum AREAS
        TAL
        TEC
        HUM
        EST
        DUI
        SS
        POS
        PEN
        INO 'xq no fue asignado
        GES
        ART
        SEM
    End Enum

    ''' <summary>
    ''' NOC is 0 and each member after it adds one, giving REP 4, SDE 5, CUR 6 and, last, AUTO at
    ''' 14.
    ''' </summary>
    Public Enum EDOMATERIAS
        NOC = 0
        AP1
        AP2
        AP3
        REP 'reprobada
        SDE 'sin derecho a examen
        CUR 'cursando
        PCU 'por cursar
        NOP 'no llevada (la que aparece en los planes)
        NOB 'no la he llevado (agrego las que no le han llevado al KARDEX)
        RC2 'reprobada con 2da oportunidad (el usuario asi lo cataloga)
        SIG 'siguiente (es para marcar las materias que son prerequisito de una seleccionada por el alumno en el mapa (Golden Layout)
        PRE 'prerequisita (caso especial de preinscripcion: reprobada de una materia que el alumno selecciono)
        REV_CUR    'REVALIDACION QUE SE ENCUENTRA CURSANDO
        AUTO
    End Enum


    Public Enum CONSULTA_AUTORIZACIONES
        REV_TEMP 'Revalidaciones Temporales (Tramite Extemporaneo)
        INSCRIPXCONSEJO
        REV_TEMP_INSCRIPCIONXCONSEJO
        CONDICIONALES 'T_Inscripciones_Autorizaciones
    End Enum


    Public Enum LOGTRAMITE
        No_Aplica = 0
        Normal = 1
        Extemporaneo = 2
        Extraordinario = 3
    End Enum
    Public Enum LOGAPLICACION
        WEB = 1
        WINDOWS = 2
    End Enum

    Public Enum LOGPROCESO
        Nada = 0 'Consultas
        PreInscripcion = 1
        Inscripcion = 2
        Kardex = 3
    End Enum

    Public Enum FUNC_EXIS_AUT
        SALIR
        GOTO_INICAR
        GOTO_AUTORIZA_1
        CONTINUA
    End Enum

    ''' <summary>
    ''' HORARIOS through CUPOS_ACTIVOS take 0 to 3, and CUPOXMATERIA is set to 5, so no member has
    ''' the value 4.
    ''' </summary>
    Public Enum TABLA_DATOS_INSCRIPCION
        HORARIOS
        MATERIAS
        KARDEX
        CUPOS_ACTIVOS

        CUPOXMATERIA = 5
    End Enum

    Public Enum CONSULTA_AUTORIZACIONES_PRE
        PRE_AUTORIZADAS
        PRE_REVTEMP

    End Enum

    Public Enum TABLA_CREDITOS
        MATERIA
        NECESARIOS

        ACTUALES
        ULTIMO_NIVEL
        PRE_INS_OB
        PRE_INS_OP
        NUM_PRE_INS
    End Enum

    Public Enum EDOMATERIAKARDEX
        NOLLEVADA
        APROBADA
        REPROBADA
    End Enum

    ''' <summary>
    ''' NO_NECESARIA is declared last but is explicitly 0, and REPROBADA follows APROBADA as 2.
    ''' APROBADA and REPROBADA therefore carry the same numbers as in EDOMATERIAKARDEX.
    ''' </summary>
    Public Enum REQUISITO
        APROBADA = 1
        REPROBADA
        NO_NECESARIA = 0
    End Enum

    Public Enum RETURN_FUNCTION
        FALSO
        CORRECTO
        MOSTRAR_MENSAJE
    End Enum

    Public Enum REPUESTAS_PREGUNTA
        NO_SE_AUN
        ACEPTO
        RECHAZO
    End Enum

    Public Enum INSCRIPCIONES_AUTORIZACIONES
        NORMAL
        CAMBIO_GRUPO
        CAMBIA_CAPACIDAD
        BAJA_MATERIA
        QUITAR_SD
        CAMBIA_ELECTIVA
    End Enum

    Public Enum ELEGIR_MAT
        SALIR
        GOTO_R3A_FORZADO
        GOTO_SIGUE
        CONTINUA
        VALIDA_REQUISITOS
    End Enum

    ''' <summary>
    ''' EMPALMADA (1) Or SATURADA (2) equals 3, the value of AMBAS, although the enum has no Flags
    ''' attribute. GRUPO_CERRADO is 4 and SIN_GRUPO is 5.
    ''' </summary>
    Public Enum EVITA_INSCRIBIR
        NADA
        EMPALMADA
        SATURADA
        AMBAS
        GRUPO_CERRADO
        SIN_GRUPO
    End Enum

    Public Enum MODALIDADES_ELECTIVA
        ELEGIR
        MAT_FAC_HABITAT
        MAT_JALVIVIO
        MAT_EXTERNAS
        TERCER_IDIOMA
        PRACTICAS_INVESTIGACION
        PRACTICAS_ARTISTICAS_DEPORTIVAS
    End Enum

    ''' <summary>
    ''' Codes come in bands starting at 101, 201, 301, 400 and 500, and each unvalued member is one
    ''' more than the one before. For example, NO_EXISTE is 102, GRUPO_EQUIVOCADO 112,
    ''' NO_PERIODO_BAJA 303, SIN_GRUPOS_OFERTADOS 408 and DESCONOCIDO2 501.
    ''' </summary>
    Public Enum CODIGO_INGLES
        DESCONOCIDO0 = 0
        EERROR = 101
        NO_EXISTE
        NO_ES_FACULTAD
        SIN_OPORTUNIDADES
        INGLES_COMPLETO
        NO_ES_FACULTAD2
        NO_SON_INSCRIPCIONES
        MAL_FORMATO_FACULTAD
        NO_HAY_CUPO
        SIN_INSCRIPCION
        INSCRITO
        GRUPO_EQUIVOCADO
        ALTA_CORRECTA = 201
        BAJA_CORRECTA
        NO_GRUPOS_NIVEL
        ZONA_INVALIDA
        MOVIMIENTOS_AGOTADOS = 301
        NO_PERIODO_ALTA
        NO_PERIODO_BAJA
        ERROR_CONSULTA_KARDEX = 400
        FALTA_PARAMETRO
        FORMATO_CICLO_MAL
        NO_DATOS_VERIFICA_PARAM
        CLAVE_NO_ENCONTRADA
        ERROR_LISTA_INSCRITOS
        ERROR_LISTA_GRUPOS
        SIN_GRUPOS_INSCRITOS
        SIN_GRUPOS_OFERTADOS
        DESCONOCIDO1 = 500
        DESCONOCIDO2
    End Enum

    Public Enum NIVELES
        CB          'CB
        I           'Semestre 1
        II          'Semestre 2
        III         'Semestre 3
        IV          'Semestre 4
        V           'Semestre 5
        VI          'Semestre 6
        VII         'Semestre 7
        VIII        'Semestre 8
        IX          'Semestre 9
        X           'Semestre 10
        ''' <summary>
        ''' ENC and XI are both 11. Enum.ToString or GetName on 11 may return either name, so
        ''' compare by value.
        ''' </summary>
        ENC = 11
        XI = 11
        XII = 12
        XIII
        XIV
        XV
    End Enum

    Public Enum TIPO_DIBUJA_PLAN
        AREAS_DPTOS = 1
        LINEA_CONOCIMIENTO = 2
    End Enum
    ''' <summary>
    ''' All values are negative, from -1 to -7, which keeps them apart from zero and positive
    ''' integers.
    ''' </summary>
    Public Enum ERROR_CORREO
        ENVIAR = -1
        INSERTAR_TMP = -2
        UPDATE_AP = -3
        INSERTAR_SA = -4
        INSERTAR_LOG = -5
        RETURN_FIN = -6
        NO_HABIA_ACTUALIZAR = -7
    End Enum


    ''' <summary>
    ''' Members are declared out of numeric order: NIVELES is 1 and LINEA_CORTE is 2.
    ''' </summary>
    Public Enum MODALIDAD
        NO_HAY = 0
        LINEA_CORTE = 2
        NIVELES = 1
        MANTENIMIENTO = 3 'Probado No afecta la opcion de mantener hasta alcanzar los creditos solicitados
        PAQUETES = 4
        INSCRIPCION_ASIGNADA = 5
    End Enum
    ''' <summary>
    ''' After NO_ESPECIFICADO, the unvalued members run 1 to 4. PRE_INSCRIPCIONES_POSGRADO is 16,
    ''' INSCRIPCIONES_POSGRADO takes 17 implicitly, and SOLCITUDES_AUTORIZACION is 18.
    ''' </summary>
    Public Enum PROCESOS
        NO_ESPECIFICADO = 0

        INSCRIPCIONES
        PRE_INSCRIPCIONES
        REGULARIZACIONES
        TITULOS

        PRE_INSCRIPCIONES_POSGRADO = 16
        INSCRIPCIONES_POSGRADO '= 17

        SOLCITUDES_AUTORIZACION = 18

    End Enum

    ''' <summary>
    ''' Starting at -1 makes PREINSCRIBIR 0 and BAJA 5. The posgrado members are 16 and 17, as in
    ''' PROCESOS, but PREINSCRIBIR (0) does not equal PRE_INSCRIPCIONES (2) there.
    ''' </summary>
    Public Enum PROCESO_REALIZAR
        SIN_ESPECIFICAR = -1
        PREINSCRIBIR
        INSCRIBIR
        PRE_E_INS
        INSERTAR_KARDEX
        KARDEXX
        BAJA
        PREINSCRIBIR_POSGRADO = 16
        INSCRIBIR_POSGRADO '= 17
    End Enum

    ''' <summary>
    ''' INDEFINIDO is -1, so I_PRE_INSCRIPCION is 0 and ELIMINAR_YO_AUTORIZAR is 9.
    ''' </summary>
    Public Enum PROCESO_FINAL_REALIZAR
        INDEFINIDO = -1
        I_PRE_INSCRIPCION
        E_PRE_INSCRIPCION
        I_INSCRIPCION
        E_INSCRIPCION
        TODO
        REALIZAR_SOLICITUD
        ELIMINAR_SOLICITUD
        APLICAR_SOLICITUD
        AUTORIZAR_SOLICITUD
        ELIMINAR_YO_AUTORIZAR
    End Enum

    Public Enum VALIDA_NIVEL_PLAN_ESTUDIO
        NO_VALIDO = 0
        ES_VALIDO = 1
        SIGUE_REVALIDACIONES = 2
    End Enum

    Public Enum TIPO_MAPA
        SELECCIONA = -1
        NADA = 0
        PRE_INSCRIPCION
        INSCRIPCION
        SOLICITA_AUTORIZACIONES
        AUTORIZA_AUTORIZACIONES
        APLICA_AUTORIZACIONES   '5
        ALTAS
        BAJAS
        KARDEX_INSERTA
        SOLICITA_AUTORIZA_AUTORIZACIONES
    End Enum

    ''' <summary>
    ''' Only 1, 2, 3, 9, 12 and 13 are named. The first three share their numbers with _3RA_VEZ,
    ''' CONDICIONADA and ADELANTADA in TIPO_MODALIDAD_PRE.
    ''' </summary>
    Public Enum TIPO_AUTORIZA
        TERCERA_VEZ = 1
        CONDICIONADA = 2
        ADELANTADA = 3
        OPTATIVA_LIBRE = 9

        ELECTIVA_LIBRE = 12
        ELECTIVA_COMPLEMENTARIA = 13
    End Enum

    Public Enum TIPO_MODALIDAD_PRE
        NO_ESPECIFICADO = 0
        ''' <summary>
        ''' The underscore is needed because a Visual Basic identifier cannot begin with a digit.
        ''' The member is 1, and the members after it run to REV_NIVEL_UNIV_EXTERNA at 9.
        ''' </summary>
        _3RA_VEZ            'REINSCRIPCION
        CONDICIONADA
        ADELANTADA
        NORMAL

        REV_NORMAL          'SOLICITUD EXTEMPORANEA
        REV_TEMPORAL        'SOLICITUD EXTRAORDINARIA
        REV_NIVEL_CARRERA   'REVALIDACION
        REV_NIVEL_JALVIVIO
        REV_NIVEL_UNIV_EXTERNA

    End Enum

    ''' <summary>
    ''' Only NIVEL_7 and NIVEL_8 equal the level in their names. NIVEL_5 is 1 and NIVEL_10 is 4, and
    ''' after NIVEL_8 the count resumes at 9 for APARTIR_NIVEL_3, ending at 11 for NIVEL_CASI_9.
    ''' </summary>
    Public Enum CASO_ALUMNO_ADELANTADO
        NINGUNO
        NIVEL_5
        NIVEL_6
        NIVEL_9
        NIVEL_10
        NIVEL_SIN_ADELANTAR_ELECT
        NIVEL_7 = 7
        NIVEL_8
        APARTIR_NIVEL_3
        APARTIR_NIVEL_9
        NIVEL_CASI_9
    End Enum

    ''' <summary>
    ''' Because these numbers are stored in a column, inserting or reordering members changes what
    ''' stored rows mean. NO_APLICA is 0 and FALTAN_CREDITOS is 9.
    ''' </summary>
    Public Enum TIPOSCONDICION 'condiciones de tabla_condiciones_especialesv van en TCC_IdTipoCondicion
        NO_APLICA
        NO_MATERIA_NIVEL
        NO_ADELANTAR

        NO_3RA_VEZ
        CORTE
        REQUISITOS_MATERIAS
        FALTA_SS
        FALTA_PP
        NO_LLEVAR_MAS_9
        FALTAN_CREDITOS

        'condiciones especiales (columna TCC_IdTipoCondicion sin nombres y sin descripcion ni campos utilizados
        PROMEDIO_REQUISITO
        ''' <summary>
        ''' This member is 11, after PROMEDIO_REQUISITO at 10. The NO_SS_X_ members run to 20, and
        ''' AGOTO_OPORTUNIDADES ends at 24.
        ''' </summary>
        NO_SS_X_NIVEL_ACTUAL
        NO_SS_X_REQUISITOS
        NO_SS_X_NO_REGULAR
        NO_SS_X_NO_TENER_MOD
        NO_SS_X_OTRAS_MATERIAS_ANTES
        NO_SS_X_MAS_3_MATERIAS
        NO_SS_X_SIN_PRE_TALLER_VIII
        NO_SS_X_SIN_APR_TALLER_VIII
        NO_SS_X_CON_MAS_2_MATERIAS
        NO_SS_X_FALTAN_CREDITOS
        FALTAN_MAT_PENDIENTES
        NO_PUEDE_MATERIAS_ULTIMO_NIVEL
        SOLO_LLEVAR_HASTA_NIVEL
        AGOTO_OPORTUNIDADES
    End Enum


    ''' <summary>
    ''' Positions 0 to 11 are implicit, with ALTAS_BAJAS at 5. SOLICITUD_AUTORIZACION fills 37
    ''' between the DUI members 35, 36 and 39.
    ''' </summary>
    Public Enum TIPOS_PROCESOS
        OTRO
        ALTAS
        BAJAS
        PAGOS
        SOLICITUDES
        ALTAS_BAJAS
        APLICACION
        AUTORIZACION
        VISUALIZAR
        HOJA_INSCRIPCION
        SOLICITUD_EXTEM
        SOLICITUD_EXTRA
        ALTAS_DUI = 35
        BAJAS_DUI

        SOLICITUD_AUTORIZACION = 37
        ALTAS_BAJAS_DUI = 39
    End Enum

    ''' <summary>
    ''' OBLIGATORIA starts at 1, so LABORATORIO is 10 and 0 has no name.
    ''' </summary>
    Public Enum TIPOS_MATERIAS
        OBLIGATORIA = 1
        OPTATIVA
        OBLIGATORIA_COND_TALLER
        E_COMPLEMENTARIA
        E_COMPLEMENTARIA_OPCION
        E_LIBRE
        E_PROFUNDIZACION
        REQUISITO_EGRESO
        OBLIGATORIA_CON_LABORATORIO
        LABORATORIO
    End Enum

    ''' <summary>
    ''' NO_TIENE_CORREO is -1, so CORREO_SIN_RESPONDER becomes 0, the default of an unset variable,
    ''' and CORREO_RESPONDIDO becomes 1.
    ''' </summary>
    Public Enum VALIDA_ELIMINA
        [Error] = -2
        MAS_2_MATERIAS = 2
        NO_TIENE_CORREO = -1
        CORREO_SIN_RESPONDER
        CORREO_RESPONDIDO
    End Enum


    ''' <summary>
    ''' CONTINUAR is 1 and GOTO_SIGUE is 2, so a variable never assigned holds 0, which has no name.
    ''' </summary>
    Public Enum GOT_RETORNO
        CONTINUAR = 1
        GOTO_SIGUE
    End Enum

    ''' <summary>
    ''' The values 1 to 6 line up with MODALIDADES_ELECTIVA, from MAT_FAC_HABITAT to
    ''' PRACTICAS_ARTISTICAS_DEPORTIVAS. Its 0 is ELEGIR where this enum has NO_APLICA.
    ''' </summary>
    Public Enum ELECTIVA_LIBRE

        NO_APLICA = 0
        MAT_FACULTAD = 1
        MAT_JALVIVIO = 2
        MAT_EXTERNAS = 3
        TERCER_IDIOMA = 4
        PRACTICAS_INV = 5
        PRACTICAS_ART = 6
    End Enum

End Class
