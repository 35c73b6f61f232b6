Imports TelbeFen.Common.Exceptions
Imports Microsoft.Office.Interop.PowerPoint
Imports TelbeFen.Mediaplus.Client.Plugin.Base.V1

Namespace Tools
    ''' <summary>
    ''' Classe utilitaire permettant le taggage et le test de tags.
    ''' </summary>
    ''' <remarks></remarks>
    Public Class Tag

#Region "Structures utilisées dans la classe public"
        ''' <summary>
        ''' Structure permettant d'obtenir un retour sur l'état de la configuration des diapositives.
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure SlideState
            ''' <summary>
            ''' ConfigurationOk is False whenever any of the other three flags is set. Only one of
            ''' those flags is set per call, because the check returns at the first failure.
            ''' </summary>
            Public TooSlide As Boolean
            Public LessSlide As Boolean
            Public UnorderedSlide As Boolean
            Public ConfigurationOk As Boolean
        End Structure

        ''' <summary>
        ''' Structure permettant d'obtenir un retour sur l'état de la configuration des masques de diapositives.
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure SlideMasterState
            Public UnorderedShape As Boolean
            ''' <summary>
            ''' ValidSlide counts shapes or layouts whose tag equals the value expected at their
            ''' current position.
            ''' </summary>
            Public ValidSlide As Integer
            Public SlideMasterOk As Boolean
        End Structure

        ''' <summary>
        ''' Structure permettant d'obtenir un retour sur l'état de la configuration d'une forme.
        ''' </summary>
        ''' <remarks></remarks>
        Public Structure ShapeState
            Public LessShape As Boolean
            Public ShapeFound As Boolean
            ''' <summary>
            ''' ShapeLevel is 0 for a direct top-level match and for no match. ShapeIndex is the
            ''' top-level position where the search stopped.
            ''' </summary>
            Public ShapeLevel As Integer
            Public ShapeIndex As Integer
            ''' <summary>
            ''' The two counts are filled only when FindShape is asked for the matching special
            ''' name.
            ''' </summary>
            Public ShapeFreeFormCount As Integer
            Public ShapeHorizontalScrollCount As Integer
        End Structure
#End Region

#Region "Enumérations utilisées dans la classe"

        ''' <summary>
        ''' Enumération des exceptions pour la classe
        ''' </summary>
        ''' <remarks></remarks>
        Friend Enum enuExceptionNumber
            ''' <summary>
            ''' Each method has its own number, and the two CheckTag overloads are kept apart.
            ''' Callers can then tell from ErrorNumber where a wrapped failure started.
            ''' </summary>
            Tag_tagshape_error = 74532349
            Tag_tagtree_error = 74532350
            Tag_counttag_error = 74532351
            Tag_checkpresentationslides_error = 74532352
            Tag_checkpresentationshape_error = 74532353
            Tag_findshape_error = 74532354
            Tag_tagpresentationslides_error = 74532355
            Tag_tagdesignsm_error = 74532356
            Tag_tagdesignlayoutsm_error = 74532357
            Tag_tagslidemasterlayout_error = 74532358
            Tag_taghandoutmaster_error = 74532359
            Tag_checkdesignsm_error = 74532360
            Tag_checkpresentationslidemasterlayout_error = 74532361
            Tag_counttagshape_error = 74532362
            Tag_counttagincustomlayout_error = 74532363
            Tag_checkdesignlayoutsm_error = 74532364
            Tag_checktag1_error = 74532365
            Tag_checktag2_error = 74532366
        End Enum

#End Region

#Region "Fonctions et Sub public"

        ''' <summary>
        ''' Permet de taguer toutes les diapositives de la présentation.
        ''' </summary>
        ''' <param name="presentation">Presentation.</param>
        ''' <returns>Integer (retourne le nombre de diapositives).</returns>
        ''' <remarks></remarks>
        Public Function TagPresentationSlides(ByRef presentation As Presentation) As Integer
            Tracehelp.DebutTrace(Me.GetType.ToString, "TagPresentationSlides")
            Dim iCount As Integer
            Try
                'Tagage de la présentation
                presentation.Tags.Add("Identite", "JALRALOR")
                'Ajout d'un tag pour chacunes des pages 
                For iCount = 1 To presentation.Slides.Count
                    ' Slides are numbered by their current order. CheckPresentationSlides later
                    ' compares slide i with this value for position i.
                    presentation.Slides(iCount).Tags.Add("Identite", "JALRALOR" & iCount)
                Next
                Tracehelp.FinTrace(Me.GetType.ToString, "TagPresentationSlides", "Count")
                ' The returned count is the slide total at tagging time. It is the value
                ' CheckPresentationSlides takes as startSlidesCount.
                Return presentation.Slides.Count
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "TagPresentationSlides")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la fonction TagPresentationSlides de la classe Tag", ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_tagpresentationslides_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "TagPresentationSlides")
                Throw oNewException
            End Try
        End Function

        ''' <summary>
        ''' Permet de taguer toutes les formes de la la diapositive donnée.
        ''' </summary>
        ''' <param name="presentation">Presentation.</param>
        ''' <param name="numSlide">Integer (numéro de la diapositive).</param>
        ''' <param name="detail">Boolean (True si nous souhaitons taguer les formes en arborescence (à plusieurs niveaux).</param>
        ''' <remarks></remarks>
        Public Sub TagShape(ByRef presentation As Presentation, ByVal numSlide As Integer, ByVal detail As Boolean)
            Dim oShape As Shape = Nothing
            Tracehelp.DebutTrace(Me.GetType.ToString, "TagShape")
            Try
                '' Tagage des formes de la diapositive courante
                For iCount = 1 To presentation.Slides(numSlide).Shapes.Count
                    ' Tags depend on position, so reordering shapes after tagging is exactly what
                    ' the checks detect. Group members are tagged only when detail is True.
                    presentation.Slides(numSlide).Shapes(iCount).Tags.Add("Identite", "JALRALOR" & iCount)
                    ' Vérification si elle est un groupe
                    If detail = True AndAlso presentation.Slides(numSlide).Shapes(iCount).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                        oShape = presentation.Slides(numSlide).Shapes(iCount)
                        'Lancement de la boucle récursive 
                        TagTree(oShape, iCount.ToString, 1)
                    End If
                Next   'Suivante
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "TagShape")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_tagshape_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "TagShape")
                Throw oNewException
            Finally
                'vider la mémoire de la forme 
                oShape = Nothing
            End Try
        End Sub

        ''' <summary>
        ''' Permet de taguer tous les masques de titre, désignés en tant que masque de diapositive (SlideMaster).
        '''                         PowerPoint 2003 et inférieur ne traite que les designs appliqués à la présentation.
        ''' </summary>
        ''' <param name="presentation">Presentation.</param>
        ''' <param name="numMaster">Integer (optional, numéro du design traité). Retour de la fonction : Integer (nombre de shapes taguées).</param>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        Public Function TagDesignSM(ByRef presentation As Presentation, Optional ByVal numMaster As Integer = 0) As Integer
            'Déclaration des variables locales
            Dim iCount As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "TagDesignSM")
            Try
                'Test si une présentation est passée
                If numMaster = 0 Then
                    For iCountDesign = 1 To presentation.Designs.Count
                        For iCountShape = 1 To presentation.Designs.Item(iCountDesign).SlideMaster.Shapes.Count
                            Tracehelp.FinTrace(Me.GetType.ToString, "TagDesignSM", "TagDesignSM")
                            iCount += 1
                            ' The value holds the design number and the shape position, joined by
                            ' a hyphen. For example, design 2, shape 3 gives the prefix followed
                            ' by "2-3", the form CheckDesignSM rebuilds.
                            presentation.Designs.Item(iCountDesign).SlideMaster.Shapes(iCountShape).Tags.Add("Identite", "JALRALOR" & iCountDesign & "-" & iCountShape)
                        Next
                    Next
                Else
                    'sinon test si un design est passée
                    For iCountShape = 1 To presentation.Designs.Item(numMaster).SlideMaster.Shapes.Count
                        Tracehelp.FinTrace(Me.GetType.ToString, "TagDesignSM", "TagDesignSM")
                        iCount += 1
                        presentation.Designs.Item(numMaster).SlideMaster.Shapes(iCountShape).Tags.Add("Identite", "JALRALOR" & numMaster & "-" & iCountShape)
                    Next
                End If
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "TagDesignSM")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TagDesignSM de la classe : " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_tagdesignsm_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "TagDesignSM")
                Throw oNewException
            End Try
            Return iCount   'Retour de la fonction
        End Function

        ''' <summary>
        ''' Permet de taguer tous les masques de disposition personnalisés (layouts), désignés en tant que masques de 
        '''                         diapositive (SlideMaster).
        ''' </summary>
        ''' <param name="presentation">Presentation.</param>
        ''' <param name="numMaster">Optional numéro du design traité, par défaut valeur = 0.</param>
        ''' <param name="numberLayout">Optional numberLayout, par défaut valeur = 0. Retour de la procédure : nombre de layout taggés.</param>
        ''' <remarks></remarks>
        Public Sub TagDesignLayoutSM(ByRef presentation As Presentation, Optional ByVal numMaster As Integer = 0, Optional ByRef numberLayout As Integer = 0)
            Tracehelp.DebutTrace(Me.GetType.ToString, "TagDesignLayoutSM")
            Try
                'Test si une présentation est passée
                If numMaster = 0 Then
                    For iCountSM = 1 To presentation.Designs.Count
                        For iCountLayout = 1 To presentation.Designs.Item(iCountSM).SlideMaster.CustomLayouts.Count
                            ' Only Shapes(1) of each layout is tagged, and the value carries the
                            ' layout position without the design number. Layouts at the same
                            ' position in different designs therefore share a value, which is what
                            ' CheckDesignLayoutSM expects. A layout without shapes makes Shapes(1)
                            ' fail and ends the whole call.
                            presentation.Designs.Item(iCountSM).SlideMaster.CustomLayouts(iCountLayout).Shapes(1).Tags.Add("Identite", "JALRALOR" & iCountLayout)
                            ' numberLayout is ByRef and is never reset. The caller's value is
                            ' added to: passing 2 for a design with 5 layouts returns 7.
                            numberLayout = numberLayout + 1
                        Next
                    Next
                Else
                    'sinon test si un design est passée
                    For iCountLayout = 1 To presentation.Designs.Item(numMaster).SlideMaster.CustomLayouts.Count
                        presentation.Designs.Item(numMaster).SlideMaster.CustomLayouts(iCountLayout).Shapes(1).Tags.Add("Identite", "JALRALOR" & iCountLayout)
                        numberLayout = numberLayout + 1
                    Next
                End If
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "TagDesignLayoutSM")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TagDesignLayoutSM de la classe : " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_tagdesignlayoutsm_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "TagDesignLayoutSM")
                Throw oNewException
            End Try
        End Sub

        ''' <summary>
        ''' Permet de taguer le masque de disposition (du slide master) passé en paramètre.
        ''' </summary>
        ''' <param name="customLayout">CustomLayouts customLayout.</param>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        Public Function TagSlideMasterLayout(ByVal customLayout As CustomLayout) As Integer
            Dim iReturn As Integer
            'Déclaration des variables locales
            Dim iCountTag As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "TagSlideMasterLayout")
            Try
                'Ajout d'un tag pour chacunes des formes 
                For iCountShape = 1 To customLayout.Shapes.Count
                    ' Every shape of the layout is tagged here, unlike TagDesignLayoutSM, which
                    ' tags only the first. The position values are the ones
                    ' CheckPresentationSlideMasterLayout expects.
                    customLayout.Shapes(iCountShape).Tags.Add("Identite", "JALRALOR" & iCountShape)
                    iCountTag = iCountTag + 1
                Next
                Tracehelp.FinTrace(Me.GetType.ToString, "TagSlideMasterLayout", "iCountTag")
                ' The result equals Shapes.Count, because every shape is tagged.
                iReturn = iCountTag
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "TagSlideMasterLayout")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TagSlideMasterLayout de la classe : " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_tagslidemasterlayout_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "TagSlideMasterLayout")
                Throw oNewException
            End Try
            Return iReturn
        End Function

        ''' <summary>
        ''' Permet de taguer le masque des pages de commentaires.
        ''' </summary>
        ''' <param name="presentation">Presentation.</param>
        ''' <remarks></remarks>
        Public Sub TagHandoutMaster(ByRef presentation As Presentation)
            Tracehelp.DebutTrace(Me.GetType.ToString, "TagHandoutMaster")
            Try
                'Ajout d'un tag pour chacunes des formes 
                For iCount = 1 To presentation.HandoutMaster.Shapes.Count
                    ' Handout master shapes are tagged by their position, starting at 1.
                    presentation.HandoutMaster.Shapes(iCount).Tags.Add("Identite", "JALRALOR" & iCount)
                Next
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "TagHandoutMaster")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction TagHandoutMaster de la classe : " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_taghandoutmaster_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "TagHandoutMaster")
                Throw oNewException
            End Try
        End Sub

        ''' <summary>
        ''' Permet de compter le nombre de diapositives possédant un tag valide.
        ''' </summary>
        ''' <param name="presentation">Presentation.</param>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        Public Function CountTag(ByVal presentation As Presentation) As Integer
            Tracehelp.DebutTrace(Me.GetType.ToString, "CountTag")
            Try
                'Déclaration des variables locales
                Dim iCount As Integer
                'Parcours des Slides 
                For iBcl As Integer = 1 To presentation.Slides.Count
                    Try
                        'Test du tagage 
                        If presentation.Slides(iBcl).Tags.Item("Identite").Substring(0, 8) = "JALRALOR" Then
                            iCount += 1
                        End If
                    Catch exC1 As ArgumentOutOfRangeException
                        ' pas le  bon tag 
                    End Try
                Next
                Trace.TraceInformation("Retour" & iCount)
                Tracehelp.FinTrace(Me.GetType.ToString, "CountTag", "iCount")
                Return iCount
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CountTag")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction CountTag du point : " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_counttag_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CountTag")
                Throw oNewException
            End Try
        End Function

        ''' <summary>
        ''' Permet de vérifier la conformité des diapositives selon la configuration passé en paramètre.
        ''' </summary>
        ''' <param name="presentation">Presentation.</param>
        ''' <param name="startSlidesCount">Integer (nombre de diapositive modèle de départ).</param>
        ''' <returns>Tag.SlideState</returns>
        ''' <remarks></remarks>
        Public Function CheckPresentationSlides(ByVal presentation As Presentation, ByVal startSlidesCount As Integer) As Tag.SlideState
            'Déclaration des variables locales
            Dim iSlidesCount As Integer = 0
            Dim iSlidesDeleted As Integer = 0
            ' A structure set to Nothing has every flag False. ConfigurationOk is raised below and
            ' cleared by each failure path, so it is False whenever another flag is set.
            Dim oSlideState As SlideState = Nothing
            Tracehelp.DebutTrace(Me.GetType.ToString, "CheckPresentationSlides")
            Try

                'Initialisation
                oSlideState.ConfigurationOk = True
                iSlidesCount = presentation.Slides.Count
                ' Counting comes first, so a presentation with more slides than expected is
                ' reported as TooSlide without any tag being read.
                If iSlidesCount > startSlidesCount Then
                    oSlideState.TooSlide = True
                    oSlideState.ConfigurationOk = False
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides", "diapo ajoutée")
                    Return oSlideState
                End If

                Try
                    ' iSlidesDeleted starts at the expected count and drops by one for each slide
                    ' that passes the identity test. A positive remainder is reported as LessSlide
                    ' and a negative one as TooSlide. Only zero goes on to the order check. With 5
                    ' expected and 4 passing, 1 remains, so LessSlide is set.
                    iSlidesDeleted = startSlidesCount
                    For iBcl As Integer = 1 To iSlidesCount
                        ' The inner handler absorbs the per-slide ArgumentOutOfRangeException, so
                        ' one slide without the tag does not stop the count of the others.
                        Try
                            'Test du tagage 
                            If presentation.Slides(iBcl).Tags.Item("Identite").Substring(0, 8) = "JALRALOR" Then
                                iSlidesDeleted = iSlidesDeleted - 1
                            End If
                        Catch exC1 As ArgumentOutOfRangeException
                            'Pas le bon tag 
                        End Try
                    Next
                Catch exC As ArgumentOutOfRangeException
                    'Balise non présente car supprimée 
                    oSlideState.TooSlide = True
                    oSlideState.ConfigurationOk = False
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides", "présence diapo non taguée")
                    Return oSlideState
                End Try

                If iSlidesDeleted > 0 Then
                    oSlideState.LessSlide = True
                    oSlideState.ConfigurationOk = False
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides", "diapo supprimée")
                    Return oSlideState
                ElseIf iSlidesDeleted < 0 Then
                    oSlideState.TooSlide = True
                    oSlideState.ConfigurationOk = False
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides", "oSlideState")
                    Return oSlideState
                Else
                    'Test des tags, recherche des Slides
                    For iBcl As Integer = 1 To iSlidesCount
                        Try
                            If Not Me.CheckTag(presentation.Slides.Item(iBcl), "JALRALOR" & iBcl) Then
                                oSlideState.UnorderedSlide = True
                                oSlideState.ConfigurationOk = False
                                Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides", "diapo désordonnées")
                                Return oSlideState
                            End If
                        Catch exC1 As ArgumentOutOfRangeException
                            'Le bon tag non trouvé 
                        End Try
                    Next
                End If

                Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides")
                Return oSlideState
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_checkpresentationslides_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlides")
                Throw oNewException
            End Try
        End Function


        ''' <summary>
        ''' Permet de vérifier la conformité des masques de titre, désignés en tant que masque de diapositive (SlideMaster).
        '''                         PowerPoint 2003 et inférieur ne traite que les designs appliqués à la présentation.
        ''' </summary>
        ''' <param name="presentation">Presentation.</param>
        ''' <param name="shapeCount">Integer (nombre de formes attendues dans un SlideMaster). </param>
        ''' <param name="numMaster">Optional (numéro du SlideMaster). Valeur de retour de la fonction : Tag.SlideMasterState (état du slide master).</param>
        ''' <returns>Tag.SlideMasterState</returns>
        ''' <remarks></remarks>
        Public Function CheckDesignSM(ByVal presentation As Presentation,
                ByVal shapeCount As Integer,
                Optional ByVal numMaster As Integer = 0) As Tag.SlideMasterState
            'Déclaration des variables locales
            Dim iCountTag As Integer = 0
            Dim oReturn As SlideMasterState = Nothing
            Tracehelp.DebutTrace(Me.GetType.ToString, "CheckDesignSM")
            Try
                oReturn.SlideMasterOk = True
                'Test si une présentation est passée
                If numMaster = 0 Then
                    For iCountDesign = 1 To presentation.Designs.Count
                        For iCountShape = 1 To presentation.Designs.Item(iCountDesign).SlideMaster.Shapes.Count
                            Try
                                ' Two separate counts are kept here. iCountTag counts shapes whose
                                ' tag merely contains the prefix. ValidSlide counts shapes whose
                                ' tag equals the exact design and position value.
                                If presentation.Designs.Item(iCountDesign).SlideMaster.Shapes(iCountShape).Tags.Item("Identite").IndexOf("JALRALOR") <> -1 Then
                                    iCountTag += 1
                                End If
                            Catch exC1 As ArgumentOutOfRangeException
                                ' pas le  bon tag 
                            End Try
                            ' The expected value must match the one TagDesignSM stamped: design
                            ' number, a hyphen, then shape position. For example, design 2, shape
                            ' 3 gives the prefix followed by "2-3".
                            If Me.CheckTag(presentation.Designs.Item(iCountDesign).SlideMaster.Shapes(iCountShape), _
                                    "JALRALOR" & iCountDesign & "-" & iCountShape) Then
                                oReturn.ValidSlide += 1
                            Else
                                ' Formes désordonnées
                            End If
                        Next
                    Next
                Else
                    'sinon test si un Design est passée
                    For iCountShape = 1 To presentation.Designs.Item(numMaster).SlideMaster.Shapes.Count
                        Try
                            If presentation.Designs.Item(numMaster).SlideMaster.Shapes(iCountShape).Tags.Item("Identite").IndexOf("JALRALOR") <> -1 Then
                                iCountTag += 1
                            End If
                        Catch exC1 As ArgumentOutOfRangeException
                            ' pas le  bon tag 
                        End Try
                        If Me.CheckTag(presentation.Designs.Item(numMaster).SlideMaster.Shapes(iCountShape), _
                                "JALRALOR" & numMaster & "-" & iCountShape) Then
                            oReturn.ValidSlide += 1
                        Else
                            ' Formes désordonnées
                        End If
                    Next
                End If

                ' Suppose 4 tagged shapes are expected and shape 3 is deleted. Shapes 1, 2 and 4
                ' then sit at positions 1 to 3, so iCountTag is 3 and ValidSlide is 2. Both this
                ' test and the missing-shape test below then fail.
                If oReturn.ValidSlide < iCountTag Then  'Si le nombre de Shapes dans le Master est différent de celui attendu
                    oReturn.UnorderedShape = True
                    Trace.TraceInformation("Retour UnorderedShape : True")
                    oReturn.SlideMasterOk = False
                    Trace.TraceInformation("Retour SlideMasterOk : False")
                End If

                ' Only tagged shapes count against shapeCount. Extra untagged shapes change
                ' neither count, so added shapes alone do not clear SlideMasterOk.
                If iCountTag < shapeCount Then
                    'Test sur le nombre de formes dans le SlideMaster
                    Trace.TraceInformation("Retour SlideMasterOk : False")
                    oReturn.SlideMasterOk = False
                End If
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckDesignSM", "oReturn")
                Return oReturn
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckDesignSM")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase la fonction CheckDesignSM de la classe : " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_checkdesignsm_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckDesignSM")
                Throw oNewException
            End Try
        End Function

        ''' <summary>
        ''' Permet de tester, pour chaque design, le masque diapositive possédant les masques de disposition possédant au moins une shape taguée JALRALOR.
        ''' </summary>
        ''' <param name="resources">ResourceManager resources.</param>
        ''' <param name="presentation">Presentation.</param>
        ''' <param name="numMaster">Optional numéro du SlideMaster, par défaut valeur = 0.</param>
        ''' <param name="initialNumberLayout">Optional (nombre de masques de disposition par défaut Integer).</param>
        ''' <returns>Tag.SlideMasterState (état du SlideMaster).</returns>
        ''' <remarks></remarks>
        Public Function CheckDesignLayoutSM(ByVal resources As ResourceManager,
                ByRef presentation As Presentation,
                Optional ByVal numMaster As Integer = 0,
                Optional ByVal initialNumberLayout As Integer = 0) As Tag.SlideMasterState
            'Déclaration des variables locales
            Dim iCountTagLayout As Integer = 0
            Dim oReturn As SlideMasterState = Nothing
            Dim iCountLayoutArray As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "CheckDesignLayoutSM")
            Try
                oReturn.SlideMasterOk = True
                'Test si une présentation est passée
                If numMaster = 0 Then
                    For iCountSM = 1 To presentation.Designs.Count
                        iCountLayoutArray = presentation.Designs.Item(iCountSM).SlideMaster.CustomLayouts.Count
                        ' Both counters are reset for every design, so each design's order is
                        ' tested at the end of its turn; the unordered test after the loop sees
                        ' the last design's counts again.
                        iCountTagLayout = 0
                        oReturn.ValidSlide = 0
                        For iCountLayout = 1 To presentation.Designs.Item(iCountSM).SlideMaster.CustomLayouts.Count
                            'Vérification de la présence du "bandeau" de la diapo 
                            Try
                                ' Layouts whose MatchingName equals the Var_UntagedLayout resource
                                ' are left out of the expected count. In this branch that happens
                                ' for every template. The test sits before the Shapes(1) read, so
                                ' the exclusion is applied even when that read throws.
                                If presentation.Designs.Item(iCountSM).SlideMaster.CustomLayouts(iCountLayout).MatchingName = resources.GetStringValue("Var_UntagedLayout") Then
                                    iCountLayoutArray -= 1
                                End If
                                If presentation.Designs.Item(iCountSM).SlideMaster.CustomLayouts(iCountLayout).Shapes(1).Tags.Item("Identite").IndexOf("JALRALOR") <> -1 Then
                                    iCountTagLayout += 1
                                End If
                            Catch ex As ArgumentOutOfRangeException   ' pas le  bon tag 
                            End Try
                            ' Only the first shape of each layout is checked. The expected value
                            ' is the layout position alone, with no design number, as
                            ' TagDesignLayoutSM stamps it.
                            If Me.CheckTag(presentation.Designs.Item(iCountSM).SlideMaster.CustomLayouts(iCountLayout).Shapes(1),
                                    "JALRALOR" & iCountLayout) Then
                                oReturn.ValidSlide += 1
                            Else
                                ' Formes désordonnées
                            End If
                        Next
                        If iCountTagLayout < iCountLayoutArray Then
                            Trace.TraceInformation("Retour SlideMasterOk : False")
                            oReturn.SlideMasterOk = False
                        End If
                        If oReturn.ValidSlide < iCountTagLayout Then oReturn.UnorderedShape = True : oReturn.SlideMasterOk = False
                    Next
                Else
                    'sinon test si un design est passé
                    iCountLayoutArray = presentation.Designs.Item(numMaster).SlideMaster.CustomLayouts.Count
                    iCountTagLayout = 0
                    oReturn.ValidSlide = 0
                    For iCountLayout = 1 To presentation.Designs.Item(numMaster).SlideMaster.CustomLayouts.Count
                        Try
                            ' In this branch the exclusion applies only when TemplateName equals
                            ' the Var_SlideMasterFinal resource, compared without regard to case.
                            If presentation.TemplateName.ToLower() = resources.GetStringValue("Var_SlideMasterFinal").ToLower() Then 'Si c'est le design final, on ne teste pas la dernière disposition car celle ci ne doit pas être taguée
                                If presentation.Designs.Item(numMaster).SlideMaster.CustomLayouts(iCountLayout).MatchingName = resources.GetStringValue("Var_UntagedLayout") Then
                                    iCountLayoutArray -= 1
                                End If
                            End If
                            If presentation.Designs.Item(numMaster).SlideMaster.CustomLayouts(iCountLayout).Shapes(1).Tags.Item("Identite").IndexOf("JALRALOR") <> -1 Then
                                iCountTagLayout += 1
                            End If
                        Catch ex As ArgumentOutOfRangeException    ' pas le  bon tag 
                        End Try
                        If Me.CheckTag(presentation.Designs.Item(numMaster).SlideMaster.CustomLayouts(iCountLayout).Shapes(1), _
                                "JALRALOR" & iCountLayout) Then
                            oReturn.ValidSlide += 1
                        Else
                            ' Formes désordonnées
                        End If
                    Next
                    If iCountTagLayout < iCountLayoutArray Then
                        'Si le nombre de Layout dans le Master est différent
                        Trace.TraceInformation("Retour SlideMasterOk : False")
                        oReturn.SlideMasterOk = False
                    End If
                    ' The count must match exactly, so both added and removed layouts fail. With 6
                    ' layouts, one of them excluded, initialNumberLayout must be 5. This
                    ' comparison is made only when a single design is checked.
                    If initialNumberLayout <> iCountLayoutArray Then
                        'Si le nombre de Layout dans le Master est différent
                        Trace.TraceInformation("Retour SlideMasterOk : False")
                        oReturn.SlideMasterOk = False
                    End If
                End If

                If oReturn.ValidSlide < iCountTagLayout Then   'Si le nombre de Shapes dans le Master est différent de celui attendu
                    oReturn.UnorderedShape = True
                    Trace.TraceInformation("Retour UnorderedShape : True")
                    oReturn.SlideMasterOk = False
                    Trace.TraceInformation("Retour SlideMasterOk : False")
                End If

                Trace.TraceInformation("Retour SlideMasterOk : True")
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckDesignLayoutSM", "oReturn")
                Return oReturn
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckDesignLayoutSM")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CheckDesignLayoutSM de la classe : " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_checkdesignlayoutsm_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckDesignLayoutSM")
                Throw oNewException
            End Try
        End Function

        ''' <summary>
        ''' Permet de vérifier un CustomLayout selon sa shape.
        ''' </summary>
        ''' <param name="customLayout">CustomLayout.</param>
        ''' <param name="indexShapeLayout">Integer (nombre de formes attendues dans un CustomLayout).</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Function CheckPresentationSlideMasterLayout(ByVal customLayout As CustomLayout,
                ByVal indexShapeLayout As Integer) As Boolean
            'Déclaration des variables locales
            Dim iCountTag As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "CheckPresentationSlideMasterLayout")
            Try
                ' Shape i must carry the tag stamped at position i. If 3 tagged shapes are
                ' expected and one shape is inserted at position 2, the old shapes 2 and 3 move to
                ' positions 3 and 4. Only 1 then matches, so the result is False.
                For iCountTagShape = 1 To customLayout.Shapes.Count
                    ' Check Tag Identite 
                    If Me.CheckTag(customLayout.Shapes(iCountTagShape), _
                            "JALRALOR" & iCountTagShape) Then 'Si le tag est valide
                        iCountTag += 1
                    End If
                Next
                ' Extra untagged shapes do not lower the count, so only missing or moved tagged
                ' shapes make this fail. A layout without shapes passes only when indexShapeLayout
                ' is 0 or less.
                If iCountTag < indexShapeLayout Then
                    'Test sur le nombre de formes dans le SlideMaster
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlideMasterLayout", "False")
                    Return False
                Else      'Test sur le nombre de formes dans le SlideMaster
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlideMasterLayout", "True")
                    Return True
                End If
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlideMasterLayout")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase la fonction CheckPresentationSlideMasterLayout de la classe : " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_checkpresentationslidemasterlayout_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationSlideMasterLayout")
                Throw oNewException
            End Try
        End Function

        ''' <summary>
        ''' Permet de vérifier les shapes d'une diapositive, pour les tests "LessElmt", "ChildElmt".
        ''' </summary>
        ''' <param name="presentation">Presentation.</param>
        ''' <param name="numSlide">Integer (numéro d'une diapositive).</param>
        ''' <param name="frameName">String (nom d'un encadré).</param>
        ''' <param name="group">Boolean (Indicateur d'un groupe).</param>
        ''' <returns>Tag.ShapeState</returns>
        ''' <remarks></remarks>
        Public Function CheckPresentationShape(ByVal presentation As Presentation, ByVal numSlide As Integer,
                ByVal frameName As String, ByVal group As Boolean) As Tag.ShapeState
            'Déclaration des variables locales
            Dim iShapeMax As Integer
            Dim iShapeCount As Integer
            Dim oGroupShape As Shape = Nothing
            Dim oStateGroup As ShapeState = Nothing
            Dim oStateSlide As ShapeState = Nothing
            Tracehelp.DebutTrace(Me.GetType.ToString, "CheckPresentationShape")
            Try
                iShapeMax = presentation.Slides.Item(numSlide).Shapes.Count
                ' Only top-level shapes are tested directly. Group members are searched only when
                ' group is True; otherwise a tag stamped inside a group is never found here.
                For iShapeCount = 1 To iShapeMax         ' Parcours des shapes de la Slide
                    ' Check Tag Identite 
                    If Me.CheckTag(presentation.Slides.Item(numSlide).Shapes.Item(iShapeCount), frameName) Then   'Si le tag est valide
                        Exit For
                    Else        'Si le tag n'est pas valide
                        ' Forme pas de la bonne Identite
                        If group = True Then
                            ' Vérification si elle est un groupe
                            If presentation.Slides.Item(numSlide).Shapes.Item(iShapeCount).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                                oGroupShape = presentation.Slides.Item(numSlide).Shapes.Item(iShapeCount)
                                For iCount = 1 To oGroupShape.GroupItems.Count
                                    ' Lancement de la boucle récursive
                                    oStateGroup = FindShape(oGroupShape.GroupItems(iCount), frameName, 1)
                                    If oStateGroup.ShapeFound = True Then
                                        oStateSlide.ShapeFound = True
                                        oStateSlide.ShapeLevel = oStateGroup.ShapeLevel
                                        Exit For
                                    End If
                                Next iCount
                            End If
                            ' oStateGroup is only set when a group is searched, and a found result
                            ' leads straight to Exit For. So reaching this with ShapeFound True
                            ' means this shape's group held the match.
                            If oStateGroup.ShapeFound = True Then
                                Exit For
                            End If
                        End If
                    End If
                Next iShapeCount
                ' Vérification si le nombre de formes parcourues dépasse la valeur maximale des formes
                If iShapeMax < iShapeCount Then
                    oStateSlide.LessShape = True
                    oStateSlide.ShapeLevel = 0
                Else
                    oStateSlide.ShapeFound = True
                    ' Retour final du nombre de formes constatées
                    oStateSlide.ShapeIndex = iShapeCount
                End If

                Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationShape", "oReturn")
                Return oStateSlide
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationShape")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_checkpresentationshape_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckPresentationShape")
                Throw oNewException
            Finally
                oGroupShape = Nothing
            End Try
        End Function

        ''' <summary>
        ''' Permet de vérifier si le tag d'une diapositive correspond à la configuration.
        ''' </summary>
        ''' <param name="slide">Slide.</param>
        ''' <param name="tagSlide">String (tag de la diapositive à vérifier).</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Function CheckTag(ByVal slide As Microsoft.Office.Interop.PowerPoint.Slide,
                ByVal tagSlide As String) As Boolean
            Tracehelp.DebutTrace(Me.GetType.ToString, "CheckTag")
            Try
                ' Vérification si le tag est valide
                If slide.Tags.Item("Identite") = tagSlide Then
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag", "True")
                    Return True
                End If
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag", "False")
                Return False
            Catch ex1 As ArgumentOutOfRangeException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag", "False")
                Return False
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction CheckTag de la classe : " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_checktag1_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag")
                Throw oNewException
            End Try
        End Function

        ''' <summary>
        ''' Permet de vérifier si le tag d'une forme correspond à la configuration.
        ''' </summary>
        ''' <param name="shape">Shape.</param>
        ''' <param name="tagShape">String (tag de la forme à vérifier).</param>
        ''' <returns>Boolean</returns>
        ''' <remarks></remarks>
        Public Function CheckTag(ByVal shape As Microsoft.Office.Interop.PowerPoint.Shape,
                ByVal tagShape As String) As Boolean
            Tracehelp.DebutTrace(Me.GetType.ToString, "CheckTag")
            Try
                ' Vérification si le tag est valide
                If shape.Tags.Item("Identite") = tagShape Then
                    Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag", "True")
                    Return True
                End If
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag", "False")
                Return False
            Catch ex1 As ArgumentOutOfRangeException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag", "False")
                Return False
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de vérification de la fonction CheckTag de la classe : " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_checktag2_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CheckTag")
                Throw oNewException
            End Try
        End Function

        ''' <summary>
        ''' Permet de chercher une diapositive par son tag.
        ''' </summary>
        ''' <param name="slides">Set de slide (parent de la diapositive à trouver).</param>
        ''' <param name="tagName">String (nom du tag recherché).</param>
        ''' <returns>Set de Slide (diapositive retournée).</returns>
        ''' <remarks></remarks>
        Public Function getSlideByTagName(ByVal slides As Slides, ByVal tagName As String) As Slide

            ' The lowest-numbered matching slide is returned. Nothing is returned when no slide
            ' matches or when the collection is empty.
            For i As Integer = 1 To slides.Count
                If CheckTag(slides(i), tagName) Then
                    Return slides(i)
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Permet de chercher une forme par son tag.
        ''' </summary>
        ''' <param name="shapes">Set de shape (parent de la forme à trouver).</param>
        ''' <param name="tagName">String (nom du tag recherché).</param>
        ''' <returns>Shape (forme retournée).</returns>
        ''' <remarks></remarks>
        Public Function getShapeByTagName(ByVal shapes As Shapes, ByVal tagName As String) As Shape

            ' The lowest-numbered matching shape is returned. Nothing is returned when no shape
            ' matches. Group members are not searched.
            For i As Integer = 1 To shapes.Count
                If CheckTag(shapes(i), tagName) Then
                    Return shapes(i)
                End If
            Next

            Return Nothing
        End Function

#End Region

#Region "Fonctions et Sub private"

        ''' <summary>
        ''' Permet d'étiqueter de manière récursive toutes les formes d'une diapositive.
        ''' </summary>
        ''' <param name="shape">Shape.</param>
        ''' <param name="ascendant">String (Désigne le hashtable des diapositives).</param>
        ''' <param name="Level">Integer (Niveau du groupe d'élément).</param>
        ''' <remarks></remarks>
        Private Sub TagTree(ByVal shape As Shape,
                ByVal ascendant As String,
                ByVal Level As Integer)
            'Déclaration des variables locales
            Dim strAscendant As String = ""
            Tracehelp.DebutTrace(Me.GetType.ToString, "TagTree")
            Try
                'Tagage des formes de la forme courante 
                For iBcl As Integer = 1 To shape.GroupItems.Count
                    ' Nested tags carry depth, position and path. Item 2 of top-level group 3 gets
                    ' level 1, the prefix, 2, then ":3". If that item is a group, its item 1 gets
                    ' level 2, the prefix, 1, then ":3,2".
                    shape.GroupItems(iBcl).Tags.Add("Identite", Level & "JALRALOR" & iBcl & ":" & ascendant)
                    'Vérification si elle est un groupe 
                    If shape.GroupItems(iBcl).Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                        'Construction de la branche 
                        strAscendant = ascendant & "," & iBcl
                        'Récursivité 
                        Me.TagTree(shape.GroupItems(iBcl), strAscendant, Level + 1)
                    End If
                    'Forme suivante de la forme courante 
                Next
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "TagTree")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_tagtree_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "TagTree")
                Throw oNewException
            End Try
        End Sub

        ''' <summary>
        ''' Permet de rechercher la forme possédant un tag identique à celui passé en paramètre. 
        ''' </summary>
        ''' <param name="shape">Shape.</param>
        ''' <param name="name">String (tag de la forme recherchée).</param>
        ''' <param name="indexLevel">Integer (niveau de l'arbre dans les shapes).</param>
        ''' <returns>Tag.ShapeState</returns>
        ''' <remarks></remarks>
        Private Function FindShape(ByVal shape As Shape,
                ByVal name As String, ByVal indexLevel As Integer) As Tag.ShapeState
            Dim oState As ShapeState = Nothing
            Tracehelp.DebutTrace(Me.GetType.ToString, "FindShape")
            Try
                ' Vérification si le tag est valide
                If Me.CheckTag(shape, name) = True Then
                    oState.ShapeFound = True
                    Trace.TraceInformation("Retour ShapeFound : True")
                    oState.ShapeLevel = indexLevel
                    Tracehelp.FinTrace(Me.GetType.ToString, "FindShape", "oReturn")
                    Return oState
                Else
                    'Pour FreeForm
                    If name = "msoFreeform" Then
                        If shape.Type = Microsoft.Office.Core.MsoShapeType.msoFreeform Then
                            oState.ShapeFreeFormCount += 1
                        End If
                    End If
                    'Pour ShapeHorizontalScroll
                    If name = "msoShapeHorizontalScroll" Then
                        If shape.Type = Microsoft.Office.Core.MsoShapeType.msoAutoShape And shape.AutoShapeType = Microsoft.Office.Core.MsoAutoShapeType.msoShapeHorizontalScroll Then
                            oState.ShapeHorizontalScrollCount += 1
                        End If
                    End If
                    ' Forme pas de la bonne Identite 
                    ' Vérification si elle est un groupe 
                    If shape.Type = Microsoft.Office.Core.MsoShapeType.msoGroup Then
                        For iCount = 1 To shape.GroupItems.Count
                            ' Lancement de la boucle récursive 
                            oState.ShapeFound = FindShape(shape.GroupItems(iCount), name, indexLevel + 1).ShapeFound
                            If oState.ShapeFound = True Then
                                oState.ShapeLevel = indexLevel + 1
                                Exit For
                            End If
                        Next
                    End If
                    Tracehelp.FinTrace(Me.GetType.ToString, "FindShape", "oReturn")
                    Return oState
                End If
            Catch Exc As ArgumentOutOfRangeException
                ' A tag read that raises ArgumentOutOfRangeException counts as not found and stops
                ' this branch of the search. It is not wrapped as an error.
                oState.ShapeFound = False
                Trace.TraceInformation("Retour ShapeFound : False")
                Tracehelp.FinTrace(Me.GetType.ToString, "FindShape", "oReturn")
                Return oState
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "FindShape")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la phase de pré-test de la classe : " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_findshape_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "FindShape")
                Throw oNewException
            End Try
        End Function

        ''' <summary>
        ''' Permet de compter le nombre de formes possédant un tag, dans une page, du niveau 1 c'est à dire autre que les Template, 
        '''                         PlaceholderZone, etc...
        ''' </summary>
        ''' <param name="presentation">Presentation.</param>
        ''' <param name="numSlide">Integer (numéro de diapositive).</param>
        ''' <param name="name">String (tag à trouver).</param>
        ''' <param name="shape">ByRef Optional shape, par défaut valeur = Nothing.</param>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        Public Function CountTagShape(ByVal presentation As Presentation, ByVal numSlide As Integer,
                ByVal name As String, Optional ByRef shape As Shape = Nothing) As Integer
            'Déclaration des variables locales
            Dim iCount As Integer
            Tracehelp.DebutTrace(Me.GetType.ToString, "CountTagShape")
            Try
                'Cours de toutes les formes
                For iBcl = 1 To presentation.Slides(numSlide).Shapes.Count
                    ' Only top-level shapes are tested, so a tag stamped on a group member is not
                    ' counted. Duplicate tags give a count above 1.
                    If Me.CheckTag(presentation.Slides.Item(numSlide).Shapes.Item(iBcl), name) Then  'Check Tag Identite 
                        iCount += 1
                        ' shape receives the last matching shape. When nothing matches, the
                        ' caller's reference is left as it was.
                        shape = presentation.Slides(numSlide).Shapes(iBcl)
                    End If
                Next
                Trace.TraceInformation("Retour " & iCount)
                Tracehelp.FinTrace(Me.GetType.ToString, "CountTagShape", "iCount")
                Return iCount
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CountTagShape")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountTagShape de la class " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_counttagshape_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CountTagShape")
                Throw oNewException
            End Try
        End Function

        ''' <summary>
        ''' Permet de compter le nombre de masques de disposition par rapport au master passé en paramètre.
        ''' </summary>
        ''' <param name="master">Design master.</param>
        ''' <param name="isNewCustomLayout">ByRef Optional Boolean (variable vérifiant l'existence de CustomLayout dans le SlideMaster, Par défaut valeur = False).</param>
        ''' <returns>Integer</returns>
        ''' <remarks></remarks>
        Public Function CountTaginCustomLayout(ByVal master As Microsoft.Office.Interop.PowerPoint.Design,
                Optional ByRef isNewCustomLayout As Boolean = False) As Integer
            'Déclaration des variables locales
            Dim iCount As Integer = 0
            Tracehelp.DebutTrace(Me.GetType.ToString, "CountTaginCustomLayout")
            Try
                'Parcours des masques de disposition 
                For iCountLayout = 1 To master.SlideMaster.CustomLayouts.Count
                    Try
                        ' As with TagDesignLayoutSM, only the first shape of each layout is
                        ' examined.
                        If master.SlideMaster.CustomLayouts(iCountLayout).Shapes(1).Tags.Item("Identite").Substring(0, 8) = "JALRALOR" Then
                            iCount += 1
                        End If
                    Catch exA As ArgumentOutOfRangeException
                        ' The flag is only ever set True here, never reset, so the caller's
                        ' initial value stands when every layout reads cleanly.
                        isNewCustomLayout = True
                    End Try
                Next
                Trace.TraceInformation("Retour " & iCount)
                Tracehelp.FinTrace(Me.GetType.ToString, "CountTaginCustomLayout", "iCount")
                Return iCount
            Catch ex As WindowsApplicationException
                Tracehelp.FinTrace(Me.GetType.ToString, "CountTaginCustomLayout")
                Throw
            Catch ex As Exception
                Dim oNewException As WindowsApplicationException = New WindowsApplicationException("Une erreur est survenue durant la vérification de la fonction CountTaginCustomLayout de la class " & Me.GetType.ToString, ex)
                oNewException.ErrorNumber = enuExceptionNumber.Tag_counttagincustomlayout_error
                Trace.TraceError("Error : " & oNewException.ToString)
                Tracehelp.FinTrace(Me.GetType.ToString, "CountTaginCustomLayout")
                Throw oNewException
            End Try
        End Function

#End Region
    End Class
End Namespace
