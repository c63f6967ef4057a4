''' <summary>
''' Holds SQL statements as public string fields, for callers to run against a Firebird-style
''' database; the class runs none itself and sets no order. The generator and the table must be
''' created before the trigger that uses them.
''' </summary>
Public Class ScriptsAtualizar

    Public CRT_GEN_ATUALIZA As String = "CREATE GENERATOR GEN_MOBILE_TBL_ATUALIZA_PED_ID;"

    Public CRT_TBL_ATUALIZA As String = "CREATE TABLE MOBILE_TBL_ATUALIZA_PED (ID INTEGER,ENVIADO  CHAR(1) DEFAULT 'N',JSON VARCHAR(32000));"

    ''' <summary>
    ''' ID comes from the generator only when an insert leaves ID null.
    ''' </summary>
    Public CRT_TGR_ATUALIZA As String = "CREATE Or ALTER TRIGGER MOBILE_TBL_ATUALIZA_PED_BI FOR MOBILE_TBL_ATUALIZA_PED ACTIVE BEFORE INSERT POSITION 0 as begin if (New.id Is null) then New.id = gen_id(gen_mobile_tbl_atualiza_ped_id,1); end; "

    Public ATL_MC130_PREVENDA As String = "ALTER TABLE MC130_PREVENDA ADD AN130_PEDIDO_PALM  Integer;"

    ''' <summary>
    ''' Running this again changes no further rows, since only null or empty values become '0'.
    ''' </summary>
    Public UPD_MC03PRO As String = "update mc03pro Set ac03cfab = '0'  where ac03cfab is null or ac03cfab = ''"

    Public CRT_TBL_USUARIO_WS As String = "CREATE TABLE MOBILE_TBL_USUARIO_WS (COD_EMPRESA INTEGER,USUARIO VARCHAR(25),SENHA VARCHAR(25),ENDERECO VARCHAR(256),ENVIA_SALDO Char(1),TP_USUARIO VARCHAR(16))"

    Public ATL_MC04REP As String = "ALTER TABLE MC04REP    ADD AC04_TIPO_PRECO CHAR(1) Default 'V'"
End Class
